' Loads the confModulo records that DLModulo lists for the current user when constructed, and
' looks them up by position or by item id.
Imports DrataVia.SelbeRa.Structs
Imports DrataVia.SelbeRa.Management
Imports DrataVia.SelbeRa.Management.DataTools

Public Class CollectionModule
    Inherits ArrayList

    Public Sub New()
        Me.Fill()
    End Sub

    ''' <summary>
    ''' An index at or past Count skips the assignment and returns the default confModulo value; a
    ''' negative index reaches ArrayList and throws.
    ''' </summary>
    Public Function GetItem(ByVal Item As Integer) As confModulo

        If Item < MyBase.Count Then
            GetItem = New confModulo
            GetItem = CType(MyBase.Item(Item), confModulo)
        End If

    End Function

    ''' <summary>
    ''' Returns the first record whose ItemID equals the argument, or the default value when none
    ''' does.
    ''' </summary>
    Public Function GetItem(ByVal ItemID As String) As confModulo

        For index As Integer = 0 To MyBase.Count - 1
            If ItemID = CType(MyBase.Item(index), confModulo).ItemID Then
                GetItem = New confModulo
                GetItem = CType(MyBase.Item(index), confModulo)
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Adds a Contains overload that matches records by item id instead of by object.
    ''' </summary>
    Public Function Contains(ByVal ItemID As String) As Boolean

        Contains = False

        For index As Integer = 0 To MyBase.Count - 1
            If ItemID = CType(MyBase.Item(index), confModulo).ItemID Then
                Contains = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Copies the MOD_C_ITEMID, MOD_C_NOME_CONTROLE and MOD_C_TIPO_CONTROLE columns of each row; an
    ''' empty table leaves the list empty.
    ''' </summary>
    Private Sub Fill()

        Dim objDLModulo As New DLModulo
        Dim objDT As New DataTable
        Dim objConfModulo As confModulo

        objDT = objDLModulo.List(CurrentUserId(), "", True)

        If objDT.Rows.Count > 0 Then

            For index As Integer = 0 To (objDT.Rows.Count - 1)

                objConfModulo = New confModulo

                objConfModulo.ItemID = objDT.Rows(index)("MOD_C_ITEMID").ToString
                objConfModulo.NomeControle = objDT.Rows(index)("MOD_C_NOME_CONTROLE").ToString
                objConfModulo.TipoControle = objDT.Rows(index)("MOD_C_TIPO_CONTROLE").ToString

                MyBase.Add(objConfModulo)

            Next

        End If

    End Sub

End Class
