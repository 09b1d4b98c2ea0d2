Imports System.Data.Entity
Imports System.Data.Entity.Database
Imports SELVILOR.Alvitix.Objects

''' <summary>
''' Entity Framework context over the single entity type T. Each subclass serves one user-defined
''' form, and the abstract members cover the form-specific reads, writes and XML output.
''' </summary>
Public MustInherit Class AlvitixManagerFormContext(Of T As {DBBaseObject, New})
    Inherits DbContext
    Implements IAlvitixManagerForm

    Public MustOverride Function GetObject(pkValue As Integer, values As Dictionary(Of String, Object), formFields As IEnumerable(Of Objects.FormField)) As DBBaseObject _
      Implements Objects.IAlvitixManagerForm.GetObject

    Public MustOverride Function GetXMLData(loadedItem As DBBaseObject) As String Implements Objects.IAlvitixManagerForm.GetXMLData
    Public MustOverride Sub SetValue(ByRef itemInfo As DBBaseObject, propertyName As String, value As Object) _
        Implements Objects.IAlvitixManagerForm.SetValue

    Public MustOverride Function GetValue(itemInfo As DBBaseObject, propertyName As String) As Object Implements Objects.IAlvitixManagerForm.GetValue

    Public MustOverride Function Create(itemInfo As DBBaseObject) As Integer Implements Objects.IAlvitixManagerForm.Create
    Public MustOverride Sub Delete(itemId As Integer) Implements Objects.IAlvitixManagerForm.Delete
    Private Shared Sub SetInitializer(t As Type)
        ' Calls Database.SetInitializer through reflection, because the concrete context type is
        ' only known at run time. The one-element array passes Nothing as the strategy, which
        ' turns off database initialization for that context.
        GetType(System.Data.Entity.Database).GetMethod("SetInitializer").MakeGenericMethod(t).Invoke(Nothing, New Object(0) {})
    End Sub
    ''' <summary>
    ''' Resolution order is the named entry, then "ConnectionString", then the first configured
    ''' entry. Only when none exists is the name itself handed to DbContext as the connection
    ''' string.
    ''' </summary>
    Private Shared Function GetConnectionString(name As String) As String

        Dim connectionString As String = ""
        Dim connectionSettings As ConnectionStringSettings =
                System.Configuration.ConfigurationManager.ConnectionStrings(
                    name)

        If (connectionSettings Is Nothing) Then
            connectionSettings =
                System.Configuration.ConfigurationManager.ConnectionStrings("ConnectionString")
        End If

        If (connectionSettings Is Nothing) _
            AndAlso System.Configuration.ConfigurationManager.ConnectionStrings.Count > 0 Then
            connectionSettings = System.Configuration.ConfigurationManager.ConnectionStrings(0)
        End If

        If Not (connectionSettings Is Nothing) Then
            connectionString = connectionSettings.ConnectionString
        Else
            connectionString = name
        End If

        Return connectionString

    End Function

    'Constructors
    Protected Sub New(connection As String)
        MyBase.New(GetConnectionString(connection))
        ' Uses the runtime type, so the initializer applies to the concrete subclass rather than
        ' this base class.
        SetInitializer(Me.GetType)
    End Sub

    'Properties
    Protected ReadOnly Property Items() As IDbSet(Of T)
        Get
            Return Me.[Set](Of T)()
        End Get
    End Property

    Public Function ItemType() As Type Implements IAlvitixManagerForm.ItemType
        Return GetType(T)
    End Function

    Public Function GetObject() As DBBaseObject Implements IAlvitixManagerForm.GetObject
        Return New T
    End Function

    Public Function List() As IEnumerable(Of DBBaseObject) Implements IAlvitixManagerForm.List

        ' ToArray runs the query right away and loads every row of the table, so the result stays
        ' usable after the context is disposed.
        Return Me.Items.ToArray

    End Function

    Public Function GetInfo(itemId As Integer) As DBBaseObject Implements IAlvitixManagerForm.GetInfo
        ' Returns Nothing when no row has this key.
        Return Me.Items.Find(itemId)
    End Function


    ''' <summary>
    ''' Nothing is returned unchanged without saving. Otherwise each call saves immediately, so it
    ''' also commits any other pending changes on this context.
    ''' </summary>
    Protected Function Create(item As T) As T
        If Not item Is Nothing Then
            Me.Items.Add(item)
            Me.SaveChanges()
        End If
        Return item
    End Function

    ''' <summary>
    ''' Saves a changed item at once. An item read by another context (each FormManagement has
    ''' its own) is attached first and saved whole, so it must hold every column, as GetInfo and
    ''' GetObject with a key give it.
    ''' </summary>
    Public Overridable Sub Update(itemInfo As DBBaseObject) Implements IAlvitixManagerForm.Update
        Dim item As T = TryCast(itemInfo, T)
        If item Is Nothing Then Return
        If Me.Entry(item).State = EntityState.Detached Then
            Me.Items.Attach(item)
            Me.Entry(item).State = EntityState.Modified
        End If
        Me.SaveChanges()
    End Sub

    ''' <summary>
    ''' Move attachments from old form stored to the new ones
    ''' </summary>
    ''' <param name="itemInfo"></param>
    ''' <param name="mover">Method to move the file (oldFormStoreFolder, newFormStoreFolder, FileName) use it to copy or move the file
    '''<para>
    '''It returns file path saved and should be saved in Attachment object
    '''</para>
    ''' </param>
    Public Overridable Sub MoveAttachments(itemInfo As DBBaseObject, mover As Func(Of String, String, String, String)) Implements IAlvitixManagerForm.MoveAttachments

    End Sub
End Class
