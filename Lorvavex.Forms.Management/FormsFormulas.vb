' Discovers formula providers through MEF and exposes the enabled ones, minus categories hidden by
' a setting. A nested catalog class composes every FormulaProvider export found in the directory
' holding that type's assembly. A single shared instance of it feeds ListFormulas, and GetFormula
' builds on ListFormulas to pick one provider by identifier.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.Text
Imports DrataVia.Library
Imports Lorvavex.Forms.Providers

Public Class FormsFormulas

#Region "-- MEF engine --"

    Public NotInheritable Class FormulaCatalog

        <ImportMany()> Public Property FormFormulas() As FormulaProvider()

        Sub New()

            Try
                Using Catalog As New AggregateCatalog()
                    ' EscapedCodeBase is a URI, so it is turned into a local path before its
                    ' directory is taken.
                    Dim sPathToFiles = IO.Path.GetDirectoryName(New Uri(GetType(FormulaProvider).Assembly.EscapedCodeBase).LocalPath)
                    Catalog.Catalogs.Add(DrataVia.Library.MEFHelper.BinCatalog(sPathToFiles))
                    Dim exportProviders As ExportProvider() = {}
                    Dim container = New CompositionContainer(Catalog, exportProviders)
                    container.ComposeParts(Me)
                End Using
            Catch ex As System.Reflection.ReflectionTypeLoadException
                Dim errorMsg As New StringBuilder
                errorMsg.AppendLine()
                errorMsg.AppendLine("Error caught when loading the library information.")
                errorMsg.AppendLine("Error details --->")
                For Each tp As Type In ex.Types
                    If tp IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tp.ToString()) Then
                        errorMsg.AppendLine(String.Format("Type Info : {0}", tp.ToString()))
                    End If
                Next
                For Each ex1 As Exception In ex.LoaderExceptions
                    If ex1 IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ex1.Message) Then
                        errorMsg.AppendLine(String.Format("Exception message : {0}", ex1.Message))
                        errorMsg.AppendLine(String.Format("Exception details : {0}", ex1.ToString()))
                    End If
                Next
                errorMsg.AppendLine("--- End of  details ---")
                Throw New Exception(errorMsg.ToString())
            End Try

        End Sub

    End Class

#End Region

    ''' <summary>
    ''' This is built when the class is first initialized, so an exception from the catalog
    ''' constructor surfaces as a TypeInitializationException on first use.
    ''' </summary>
    Private Shared _allFormulas As New FormulaCatalog()

    Public Shared Function ListFormulas() As IEnumerable(Of FormulaProvider)
        Dim allForms As FormulaProvider() = _allFormulas.FormFormulas.Where(Function(f) f.Enabled).Select(Function(f) f).ToArray()
        Dim entryFilter As String = Settings.GetSetting(Of String)("Lorvavex.Forms.Formulas.HideCategories", String.Empty)
        If Not String.IsNullOrWhiteSpace(entryFilter) Then
            ' Example: "Date;;Math;Math" becomes {"Date","Math"}. Entries are not trimmed, so "
            ' Math" only matches text containing that leading space.
            Dim hideCategories As String() = entryFilter.Split(";"c).Where(Function(c) Not String.IsNullOrWhiteSpace(c)).Select(Function(c) c).Distinct().ToArray()
            If hideCategories?.Any() Then
                allForms = allForms.Where(Function(a) Not IsFiltered(a.Category, hideCategories)).Select(Function(a) a).ToArray()
            End If
        End If
        Return allForms.ToArray()
    End Function

    Private Shared Function IsFiltered(formulaCateg As String, filteredCategs As String()) As Boolean
        For Each cat As String In filteredCategs
            ' This is a case-sensitive substring test, so hiding "Date" also hides a category
            ' named "DateTime".
            If formulaCateg.Contains(cat) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function GetFormula(identifier As String) As FormulaProvider
        ' Identifiers match ignoring case, but only among enabled, non-hidden providers, so a
        ' disabled or hidden one yields Nothing. If identifiers repeat, the first in catalog order
        ' wins.
        Return ListFormulas().Where(Function(f) f.Identifier.Equals(identifier, StringComparison.InvariantCultureIgnoreCase)).Select(Function(f) f).FirstOrDefault()
    End Function

End Class
