Imports System.Configuration
Imports DrataVia.Library
Imports DrataVia.Monitoring

Namespace Export

    ''' <summary>
    ''' Moves a menu with its items between portals as a file: the menu and plain copies of its
    ''' items, binary-serialized and Base64-encoded (Library.Objects). Failures are logged under
    ''' code 101000.
    ''' </summary>
    Public Class MenuConfig

        ''' <summary>
        ''' Writes the menu MenuId to Filename. False when the menu does not exist or the write fails.
        ''' </summary>
        Public Shared Function ExportToFile(ByVal MenuId As Integer, ByVal Filename As String) As Boolean
            Try
                Dim source As Objects.Menu = Management.MenuConfig.GetInfo(MenuId)
                If source Is Nothing OrElse source.Id < 1 OrElse String.IsNullOrEmpty(Filename) Then Return False

                Dim exported As New Objects.Menu With {.MenuAlias = source.MenuAlias, .Editors = source.Editors, .Readers = source.Readers,
                                                       .Languages = source.Languages, .SystemMenu = source.SystemMenu, .Owner = source.Owner,
                                                       .Items = New List(Of Objects.MenuItem)}
                If source.Items IsNot Nothing Then
                    For Each item As Objects.MenuItem In source.Items
                        exported.Items.Add(New Objects.MenuItem With {.Readers = item.Readers, .Name = item.Name, .Url = item.Url, .Target = item.Target,
                                                                      .Hierarchy = item.Hierarchy, .LocalOnly = item.LocalOnly, .SystemMenu = item.SystemMenu,
                                                                      .Image = item.Image, .Icon = item.Icon, .Statusbar = item.Statusbar,
                                                                      .Language = item.Language, .NameKey = item.NameKey, .CSSClass = item.CSSClass})
                    Next
                End If

                Return Files.WriteFile(Filename, Library.Objects.ConvertObjectToString(exported, SettingsSerializeAs.Binary))
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Export.MenuConfig.ExportToFile", ex.ToString, EventCodes.Framework, ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds the menu held in Filename, under NewAlias when given and for OwnerId when not 0, and
        ''' returns its new Id (0 on failure). A taken alias becomes "Imported {alias} # n".
        ''' The file is read as ExportToFile writes it; any type but the menu, its items and their list is refused.
        ''' </summary>
        Public Shared Function ImportFromFile(ByVal Filename As String, Optional ByVal NewAlias As String = "", Optional ByVal OwnerId As Integer = 0) As Integer
            Try
                Dim content As String = Files.ReadFile(Filename)
                If String.IsNullOrEmpty(content) Then Return 0
                Dim reader As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New ExportedTypesBinder()}
                Dim imported As Objects.Menu = TryCast(reader.Deserialize(New IO.MemoryStream(Convert.FromBase64String(content))), Objects.Menu)
                If imported Is Nothing Then Return 0

                If Not String.IsNullOrWhiteSpace(NewAlias) Then imported.MenuAlias = NewAlias
                If String.IsNullOrWhiteSpace(imported.MenuAlias) Then Return 0
                If OwnerId <> 0 Then imported.Owner = OwnerId

                Dim baseAlias As String = imported.MenuAlias
                Dim counter As Integer = 0
                While Management.MenuConfig.GetInfobyAlias(imported.MenuAlias) IsNot Nothing AndAlso counter < 50
                    counter += 1
                    imported.MenuAlias = String.Format("Imported {0} # {1}", baseAlias, counter)
                End While

                Dim items As IList(Of Objects.MenuItem) = imported.Items
                imported.Id = 0
                imported.Items = Nothing
                If Management.MenuConfig.Add(imported) < 1 Then Return 0

                If items IsNot Nothing Then
                    For Each item As Objects.MenuItem In items
                        item.Id = 0
                        item.ParentMenu = imported
                        Management.MenuItem.Add(item)
                    Next
                End If
                Return imported.Id
            Catch ex As Exception
                Events.Raise(EventTypes.Error, "Menu.Export.MenuConfig.ImportFromFile", ex.ToString, EventCodes.Framework, ex)
                Return 0
            End Try
        End Function

        ''' <summary>Lets the import make only the types that ExportToFile writes, and refuses any other.</summary>
        Private Class ExportedTypesBinder
            Inherits System.Runtime.Serialization.SerializationBinder
            Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
                Dim found As Type = Type.GetType(typeName & ", " & assemblyName)
                If found Is GetType(Objects.Menu) OrElse found Is GetType(Objects.MenuItem) OrElse found Is GetType(List(Of Objects.MenuItem)) Then Return found
                Throw New System.Runtime.Serialization.SerializationException("Not a type of an exported menu: " & typeName)
            End Function
        End Class

    End Class

End Namespace
