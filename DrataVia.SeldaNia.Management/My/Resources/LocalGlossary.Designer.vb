Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class LocalGlossary

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DrataVia.SeldaNia.Management.LocalGlossary", GetType(LocalGlossary).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property A1() As String
            Get
                Return ResourceManager.GetString("A1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property A2() As String
            Get
                Return ResourceManager.GetString("A2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property A3() As String
            Get
                Return ResourceManager.GetString("A3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property A4() As String
            Get
                Return ResourceManager.GetString("A4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property A5() As String
            Get
                Return ResourceManager.GetString("A5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addnew() As String
            Get
                Return ResourceManager.GetString("addnew", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property addtext() As String
            Get
                Return ResourceManager.GetString("addtext", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property allowadd() As String
            Get
                Return ResourceManager.GetString("allowadd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B1() As String
            Get
                Return ResourceManager.GetString("B1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B2() As String
            Get
                Return ResourceManager.GetString("B2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B3() As String
            Get
                Return ResourceManager.GetString("B3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property chart() As String
            Get
                Return ResourceManager.GetString("chart", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property connection() As String
            Get
                Return ResourceManager.GetString("connection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property consult() As String
            Get
                Return ResourceManager.GetString("consult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dataformat() As String
            Get
                Return ResourceManager.GetString("dataformat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property disablepreview() As String
            Get
                Return ResourceManager.GetString("disablepreview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E1() As String
            Get
                Return ResourceManager.GetString("E1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E10() As String
            Get
                Return ResourceManager.GetString("E10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E11() As String
            Get
                Return ResourceManager.GetString("E11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E12() As String
            Get
                Return ResourceManager.GetString("E12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E13() As String
            Get
                Return ResourceManager.GetString("E13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E2() As String
            Get
                Return ResourceManager.GetString("E2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E3() As String
            Get
                Return ResourceManager.GetString("E3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E4() As String
            Get
                Return ResourceManager.GetString("E4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E5() As String
            Get
                Return ResourceManager.GetString("E5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E6() As String
            Get
                Return ResourceManager.GetString("E6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E7() As String
            Get
                Return ResourceManager.GetString("E7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E8() As String
            Get
                Return ResourceManager.GetString("E8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property E9() As String
            Get
                Return ResourceManager.GetString("E9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property edit() As String
            Get
                Return ResourceManager.GetString("edit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exportcsv() As String
            Get
                Return ResourceManager.GetString("exportcsv", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exportexcel() As String
            Get
                Return ResourceManager.GetString("exportexcel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exporttxt() As String
            Get
                Return ResourceManager.GetString("exporttxt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property form() As String
            Get
                Return ResourceManager.GetString("form", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property listonload() As String
            Get
                Return ResourceManager.GetString("listonload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgsure() As String
            Get
                Return ResourceManager.GetString("msgsure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property pagepreview() As String
            Get
                Return ResourceManager.GetString("pagepreview", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property remove() As String
            Get
                Return ResourceManager.GetString("remove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property repconfig() As String
            Get
                Return ResourceManager.GetString("repconfig", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reportType() As String
            Get
                Return ResourceManager.GetString("reportType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property search() As String
            Get
                Return ResourceManager.GetString("search", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sumcolumn() As String
            Get
                Return ResourceManager.GetString("sumcolumn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sumnone() As String
            Get
                Return ResourceManager.GetString("sumnone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sumrow() As String
            Get
                Return ResourceManager.GetString("sumrow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sumtype() As String
            Get
                Return ResourceManager.GetString("sumtype", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T1() As String
            Get
                Return ResourceManager.GetString("T1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T10() As String
            Get
                Return ResourceManager.GetString("T10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T11() As String
            Get
                Return ResourceManager.GetString("T11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T12() As String
            Get
                Return ResourceManager.GetString("T12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T13() As String
            Get
                Return ResourceManager.GetString("T13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T14() As String
            Get
                Return ResourceManager.GetString("T14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T15() As String
            Get
                Return ResourceManager.GetString("T15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T16() As String
            Get
                Return ResourceManager.GetString("T16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T17() As String
            Get
                Return ResourceManager.GetString("T17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T18() As String
            Get
                Return ResourceManager.GetString("T18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T19() As String
            Get
                Return ResourceManager.GetString("T19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T2() As String
            Get
                Return ResourceManager.GetString("T2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T20() As String
            Get
                Return ResourceManager.GetString("T20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T21() As String
            Get
                Return ResourceManager.GetString("T21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T22() As String
            Get
                Return ResourceManager.GetString("T22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T23() As String
            Get
                Return ResourceManager.GetString("T23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T24() As String
            Get
                Return ResourceManager.GetString("T24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T25() As String
            Get
                Return ResourceManager.GetString("T25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T26() As String
            Get
                Return ResourceManager.GetString("T26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T27() As String
            Get
                Return ResourceManager.GetString("T27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T28() As String
            Get
                Return ResourceManager.GetString("T28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T29() As String
            Get
                Return ResourceManager.GetString("T29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T3() As String
            Get
                Return ResourceManager.GetString("T3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T30() As String
            Get
                Return ResourceManager.GetString("T30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T31() As String
            Get
                Return ResourceManager.GetString("T31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T32() As String
            Get
                Return ResourceManager.GetString("T32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T33() As String
            Get
                Return ResourceManager.GetString("T33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T34() As String
            Get
                Return ResourceManager.GetString("T34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T35() As String
            Get
                Return ResourceManager.GetString("T35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T36() As String
            Get
                Return ResourceManager.GetString("T36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T37() As String
            Get
                Return ResourceManager.GetString("T37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T38() As String
            Get
                Return ResourceManager.GetString("T38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T39() As String
            Get
                Return ResourceManager.GetString("T39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T4() As String
            Get
                Return ResourceManager.GetString("T4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T40() As String
            Get
                Return ResourceManager.GetString("T40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T41() As String
            Get
                Return ResourceManager.GetString("T41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T42() As String
            Get
                Return ResourceManager.GetString("T42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T43() As String
            Get
                Return ResourceManager.GetString("T43", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T44() As String
            Get
                Return ResourceManager.GetString("T44", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T45() As String
            Get
                Return ResourceManager.GetString("T45", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T46() As String
            Get
                Return ResourceManager.GetString("T46", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T47() As String
            Get
                Return ResourceManager.GetString("T47", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T48() As String
            Get
                Return ResourceManager.GetString("T48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T49() As String
            Get
                Return ResourceManager.GetString("T49", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T5() As String
            Get
                Return ResourceManager.GetString("T5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T50() As String
            Get
                Return ResourceManager.GetString("T50", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T51() As String
            Get
                Return ResourceManager.GetString("T51", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T52() As String
            Get
                Return ResourceManager.GetString("T52", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T53() As String
            Get
                Return ResourceManager.GetString("T53", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T54() As String
            Get
                Return ResourceManager.GetString("T54", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T55() As String
            Get
                Return ResourceManager.GetString("T55", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T56() As String
            Get
                Return ResourceManager.GetString("T56", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T57() As String
            Get
                Return ResourceManager.GetString("T57", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T58() As String
            Get
                Return ResourceManager.GetString("T58", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T6() As String
            Get
                Return ResourceManager.GetString("T6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T7() As String
            Get
                Return ResourceManager.GetString("T7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T8() As String
            Get
                Return ResourceManager.GetString("T8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property T9() As String
            Get
                Return ResourceManager.GetString("T9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property seldania() As String
            Get
                Return ResourceManager.GetString("seldania", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property zuriregistration() As String
            Get
                Return ResourceManager.GetString("zuriregistration", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
