' Keeps a form's control ids as a list of strings and generates new ids from the module list. Each
' module's lowercased item id has a counter in objCounterID that starts at "0". GetNextID raises
' that counter and appends it to the module's control name, skipping names already in the list, so
' generated ids are unique within one instance.
Imports System.Web.UI.WebControls
Imports DrataVia.SelbeRa.Structs


' Collection que contem as informações do controle e gera os IDs automaticos
Public Class CollectionControlForm
    Inherits ArrayList

    Private objCollectionModule As CollectionModule
    Private objCounterID As ArrayList ' Guarda todos os itemIDs e os seus códigos

    Public Sub New()
        objCollectionModule = New CollectionModule
        FillCounterID()
    End Sub

    Private Sub FillCounterID()

        objCounterID = New ArrayList
        Dim objLi As ListItem 'text = itemID, value = id

        For index As Integer = 0 To objCollectionModule.Count - 1
            objLi = New ListItem
            objLi.Text = objCollectionModule.GetItem(index).ItemID.ToLower
            objLi.Value = CStr(0)
            objCounterID.Add(objLi)
        Next

    End Sub

    ''' <summary>
    ''' Matching ignores case and surrounding spaces. Example: control name "txt", counter 0, list
    ''' already holding "txt1": 1 is taken, so 2 is tried, the counter becomes 2 and "txt2" is
    ''' returned. An unknown item id returns "".
    ''' </summary>
    Private Function GetNextID(ByVal pstrItemID As String) As String

        Dim intNextID As Integer
        Dim strNome As String = ""
        Dim strItemID As ListItem = New ListItem

        For index As Integer = 0 To objCounterID.Count - 1
            strItemID = CType(objCounterID(index), ListItem)
            If strItemID.Text.ToLower.Equals(pstrItemID.Trim.ToLower) Then
                intNextID = Convert.ToInt32(strItemID.Value) + 1
                strNome = objCollectionModule.GetItem(strItemID.Text).NomeControle
                While MyBase.Contains(strNome & intNextID)
                    intNextID += 1
                End While
                strItemID.Value = CStr(intNextID)
                objCounterID(index) = strItemID
                strNome &= CStr(intNextID)
                Exit For
            End If
        Next

        Return strNome

    End Function

    ''' <summary>
    ''' Get the next Id for the object based in the 
    ''' itemId and the page the object is contained.
    ''' </summary>
    ''' <param name="pstrItemID"></param>
    ''' <param name="pageId"></param>
    ''' <returns></returns>
    Private Function GetNextID(pstrItemID As String, pageId As Integer) As String
        Dim intNextID As Integer
        Dim strNome As String = ""
        Dim strItemID As ListItem = New ListItem

        For index As Integer = 0 To objCounterID.Count - 1
            strItemID = CType(objCounterID(index), ListItem)
            If strItemID.Text.ToLower.Equals(pstrItemID.Trim.ToLower) Then
                intNextID = Convert.ToInt32(strItemID.Value) + 1
                ' Inserts the page number and a "p", e.g. "txt" on page 2 gives "txt2p1". The
                ' counter is shared with the other overload, so numbers continue across both
                ' forms.
                strNome = String.Format("{0}{1}p", objCollectionModule.GetItem(strItemID.Text).NomeControle, pageId.ToString())
                While MyBase.Contains(strNome & intNextID)
                    intNextID += 1
                End While
                strItemID.Value = CStr(intNextID)
                objCounterID(index) = strItemID
                strNome &= CStr(intNextID)
                Exit For
            End If
        Next

        Return strNome
    End Function

    ''' <summary>
    ''' Only a blank ID is replaced by a generated one, and duplicates are not checked, so the same
    ''' ID can be added twice.
    ''' </summary>
    Public Function Add(ByVal ItemID As String, Optional ID As String = "") As String
        ' faz a verificação aqui.
        If (String.IsNullOrWhiteSpace(ID)) Then
            ID = GetNextID(ItemID)
        End If

        MyBase.Add(ID)
        Return ID
    End Function

    Public Function Add(ByVal ItemID As String, ByVal pageId As Integer, Optional ID As String = "") As String

        ' With pageId 0 or less a blank ID is added as it is, so "" can enter the list.
        If (String.IsNullOrWhiteSpace(ID)) AndAlso pageId > 0 Then
            ID = GetNextID(ItemID, pageId)
        End If

        MyBase.Add(ID)
        Return ID
    End Function

    ''' <summary>
    ''' ArrayList.Remove drops the first entry equal to the given string, and True comes back even
    ''' when nothing matched.
    ''' </summary>
    Public Function Remove(ByVal ItemID As String) As Boolean
        MyBase.Remove(ItemID)
        Return True
    End Function


End Class
