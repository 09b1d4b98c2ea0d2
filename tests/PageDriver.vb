Imports System.Reflection
Imports System.Web.UI

''' <summary>
''' Builds a page or user control of the program as its designer file declares it: each control it
''' declares gets a new instance of its declared type (user controls get theirs in turn), so that a test can
''' set the fields as a user would and call the page's own handlers, as a post-back does.
''' </summary>
Public Module PageDriver

    Public Function Build(Of T As {Control, New})() As T
        Dim target As New T()
        Fill(target)
        Return target
    End Function

    Public Sub Fill(target As Control)
        Dim flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim type = target.GetType()
        While type IsNot Nothing AndAlso GetType(TemplateControl).IsAssignableFrom(type) AndAlso type.Assembly IsNot GetType(Control).Assembly
            For Each field In type.GetFields(flags Or BindingFlags.DeclaredOnly)
                If GetType(Control).IsAssignableFrom(field.FieldType) AndAlso Not field.FieldType.IsAbstract AndAlso field.GetValue(target) Is Nothing Then
                    Dim ctl = CType(Activator.CreateInstance(field.FieldType), Control)
                    ctl.ID = field.Name.TrimStart("_"c)
                    ' through the WithEvents property where there is one, so the Handles clauses are joined
                    Dim prop = type.GetProperty(ctl.ID, flags Or BindingFlags.DeclaredOnly)
                    If prop IsNot Nothing AndAlso prop.CanWrite Then prop.SetValue(target, ctl) Else field.SetValue(target, ctl)
                    Fill(ctl)
                    target.Controls.Add(ctl)
                End If
            Next
            type = type.BaseType
        End While
    End Sub

    ''' <summary>A control that the page declares, by its name.</summary>
    Public Function Ctl(Of T As Control)(target As Control, name As String) As T
        Return CType(target.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>Calls a handler of the page (a button's Click, ...), or a step of its own load, by its name.</summary>
    Public Sub Raise(target As Object, handler As String, Optional args As EventArgs = Nothing)
        Dim method = target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        method.Invoke(target, If(method.GetParameters().Length = 0, Nothing, New Object() {target, If(args, EventArgs.Empty)}))
    End Sub

End Module
