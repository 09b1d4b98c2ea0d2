' Reads, adds, updates and deletes Objects.Email records through DBContext, one call per method.
Imports DrataVia.WFWorkflow.Objects
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Library

Public Module Email

#Region " Public Interface "

#Region " Public Methods "

        Public Function GetInfo(ByVal itemId As Integer) As Objects.Email

            Return DBContext.GetItem(Of Objects.Email)(itemId, Nothing, Nothing, Nothing)

        End Function

        Public Sub Delete(ByVal ItemId As Integer)

            DBContext.DeleteItem(Of Objects.Email)(ItemId.ToString, String.Empty, False)

        End Sub

        ''' <summary>
        ''' Returns the PrazoId of the stored email, not an Id; Dependencias likewise fetches a
        ''' notification by its deadline's Id.
        ''' </summary>
        Public Function Create(ByRef ItemInfo As Objects.Email) As Integer

            DBContext.AddItem(ItemInfo, Nothing)
            Return ItemInfo.PrazoId

        End Function

        Public Sub Update(ByRef ItemInfo As Objects.Email)

            DBContext.UpdateItem(ItemInfo, Nothing)

        End Sub

#End Region


#End Region


End Module
