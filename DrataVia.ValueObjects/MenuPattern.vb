' Describes one menu appearance for the WFMPT_MENUPATTERN table. It holds position and size as
' Int16 values; orientation, alignment and transition text; two color and image groups; and
' border, font, sub-image and separator settings. Each string getter returns an empty string for
' an unset field, and no setter trims or checks its input against the length in its attribute.
' Three lists hold the MenuStyle rows whose root, sub or selected pattern column refers to this
' pattern, the same columns that MenuStyle's RootPattern, SubPattern and SelPattern use. Styles
' merges these lists into one list with distinct Ids.
Imports System
Imports System.Collections.Generic
Imports DrataVia.Data.DAOAttributes


<Serializable(), DAOClass("WFMPT_MENUPATTERN", "WFFramework")> _
Public Class MenuPattern

    ''' <summary>
    ''' Stays 0 until set, and Equals compares only this field, so two unsaved patterns count as
    ''' equal.
    ''' </summary>
    Private intId As Integer
    Private strName As String

    ''' <summary>
    ''' The position and size fields are Int16, so each holds -32768 to 32767 and starts at 0.
    ''' </summary>
    Private intTop As Int16
    Private intLeft As Int16
    Private intPadding As Int16
    Private intWidth As Int16
    Private intHeight As Int16
    ''' <summary>
    ''' Free text with attribute lengths of 19, 7 and 120, none of which is enforced when set.
    ''' </summary>
    Private strOrientation As String
    Private strAlignment As String
    Private strTransition As String

    ''' <summary>
    ''' The first group of four: three color strings with attribute length 11 and an image path of
    ''' length 100.
    ''' </summary>
    Private strOfFnColor As String
    Private strOfBgColor As String
    Private strOfBdColor As String
    Private strOfBgImage As String

    ''' <summary>
    ''' The second group, with the same layout and lengths as the first.
    ''' </summary>
    Private strOnFnColor As String
    Private strOnBgColor As String
    Private strOnBdColor As String
    Private strOnBgImage As String

    Private strBdColor As String
    Private intBdWidth As Int16

    ''' <summary>
    ''' The font settings are all strings, FntBold included, so any text is accepted rather than a
    ''' Boolean.
    ''' </summary>
    Private strFntSize As String
    Private strFntStyle As String
    Private strFntBold As String
    Private strFntName As String
    Private strFntDecoration As String

    ''' <summary>
    ''' A sub-image path, its Int16 padding and a position string whose attribute gives 15.
    ''' </summary>
    Private strSubImage As String
    Private intSubImagePadding As Int16
    Private strSubImagePosition As String

    ''' <summary>
    ''' The separator color is text, while its size and padding are Int16 values that start at 0.
    ''' </summary>
    Private strSeparatorColor As String
    Private intSeparatorSize As Int16
    Private intSeparatorPadding As Int16


    ''' <summary>
    ''' Equality is by Id alone. Nothing or another type returns False.
    ''' </summary>
    Public Overrides Function Equals(ByVal Obj As Object) As Boolean
        Dim m As MenuPattern = TryCast(Obj, MenuPattern)
        If m IsNot Nothing AndAlso m.Id = intId Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Id carries the extra True argument in its attribute, as the Id of every class here does, and
    ''' the setter accepts any Integer.
    ''' </summary>
    <DAOProperty("MPT_N_ID", CType(0, Int16), True)> _
    Public Overridable Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property

    ''' <summary>
    ''' The attribute gives 20, but the setter stores longer names unchanged, and Nothing is kept
    ''' and read back as an empty string.
    ''' </summary>
    <DAOProperty("MPT_C_NAME", CType(20, Int16))> _
    Public Overridable Property Name() As String
        Get
            If strName Is Nothing Then
                Return ""
            Else
                Return strName
            End If
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    ''' <summary>
    ''' No range check is made: negative values are stored as given, and a number outside Int16
    ''' fails in the caller's conversion, not here.
    ''' </summary>
    <DAOProperty("MPT_N_TOP")> _
    Public Overridable Property Top() As Int16
        Get
            Return intTop

        End Get
        Set(ByVal Value As Int16)
            intTop = Value

        End Set
    End Property

    <DAOProperty("MPT_N_LEFT")> _
    Public Overridable Property Left() As Int16
        Get
            Return intLeft

        End Get
        Set(ByVal Value As Int16)
            intLeft = Value

        End Set
    End Property

    <DAOProperty("MPT_N_PADDING")> _
    Public Overridable Property Padding() As Int16
        Get
            Return intPadding

        End Get
        Set(ByVal Value As Int16)
            intPadding = Value

        End Set
    End Property

    ''' <summary>
    ''' Width and Height are stored independently, and nothing ties them to Top, Left or Padding.
    ''' </summary>
    <DAOProperty("MPT_N_WIDTH")> _
    Public Overridable Property Width() As Int16
        Get
            Return intWidth

        End Get
        Set(ByVal Value As Int16)
            intWidth = Value

        End Set
    End Property

    <DAOProperty("MPT_N_HEIGHT")> _
    Public Overridable Property Height() As Int16
        Get
            Return intHeight

        End Get
        Set(ByVal Value As Int16)
            intHeight = Value

        End Set
    End Property

    ''' <summary>
    ''' Orientation and the other text settings are stored as passed, and the 19 in the attribute is
    ''' not applied here.
    ''' </summary>
    <DAOProperty("MPT_C_ORIENTATION", CType(19, Int16))> _
    Public Overridable Property Orientation() As String
        Get
            If strOrientation Is Nothing Then
                Return ""
            Else
                Return strOrientation
            End If
        End Get
        Set(ByVal Value As String)
            strOrientation = Value
        End Set
    End Property

    <DAOProperty("MPT_C_ALIGNMENT", CType(7, Int16))> _
    Public Overridable Property Alignment() As String
        Get
            If strAlignment Is Nothing Then
                Return ""
            Else
                Return strAlignment
            End If
        End Get
        Set(ByVal Value As String)
            strAlignment = Value
        End Set
    End Property

    <DAOProperty("MPT_C_TRANSITION", CType(120, Int16))> _
    Public Overridable Property Transition() As String
        Get
            If strTransition Is Nothing Then
                Return ""
            Else
                Return strTransition
            End If
        End Get
        Set(ByVal Value As String)
            strTransition = Value
        End Set
    End Property


    ''' <summary>
    ''' Colors are plain strings with no format check, so text of any content and length is kept.
    ''' </summary>
    <DAOProperty("MPT_C_OF_FNCOLOR", CType(11, Int16))> _
    Public Overridable Property OfFnColor() As String
        Get
            If strOfFnColor Is Nothing Then
                Return ""
            Else
                Return strOfFnColor
            End If
        End Get
        Set(ByVal Value As String)
            strOfFnColor = Value
        End Set
    End Property

    <DAOProperty("MPT_C_OF_BGCOLOR", CType(11, Int16))> _
    Public Overridable Property OfBgColor() As String
        Get
            If strOfBgColor Is Nothing Then
                Return ""
            Else
                Return strOfBgColor
            End If
        End Get
        Set(ByVal Value As String)
            strOfBgColor = Value
        End Set
    End Property

    <DAOProperty("MPT_C_OF_BDCOLOR", CType(11, Int16))> _
    Public Overridable Property OfBdColor() As String
        Get
            If strOfBdColor Is Nothing Then
                Return ""
            Else
                Return strOfBdColor
            End If
        End Get
        Set(ByVal Value As String)
            strOfBdColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Image path for the first group, stored unchanged, with no check that the path exists.
    ''' </summary>
    <DAOProperty("MPT_C_OF_BGIMAGE", CType(100, Int16))> _
    Public Overridable Property OfBgImage() As String
        Get
            If strOfBgImage Is Nothing Then
                Return ""
            Else
                Return strOfBgImage
            End If
        End Get
        Set(ByVal Value As String)
            strOfBgImage = Value
        End Set
    End Property

    <DAOProperty("MPT_C_ON_FNCOLOR", CType(11, Int16))> _
    Public Overridable Property OnFnColor() As String
        Get
            If strOnFnColor Is Nothing Then
                Return ""
            Else
                Return strOnFnColor
            End If
        End Get
        Set(ByVal Value As String)
            strOnFnColor = Value
        End Set
    End Property

    <DAOProperty("MPT_C_ON_BGCOLOR", CType(11, Int16))> _
    Public Overridable Property OnBgColor() As String
        Get
            If strOnBgColor Is Nothing Then
                Return ""
            Else
                Return strOnBgColor
            End If
        End Get
        Set(ByVal Value As String)
            strOnBgColor = Value
        End Set
    End Property

    <DAOProperty("MPT_C_ON_BDCOLOR", CType(11, Int16))> _
    Public Overridable Property OnBdColor() As String
        Get
            If strOnBdColor Is Nothing Then
                Return ""
            Else
                Return strOnBdColor
            End If
        End Get
        Set(ByVal Value As String)
            strOnBdColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors OfBgImage for the second group, with the same 100 in its attribute.
    ''' </summary>
    <DAOProperty("MPT_C_ON_BGIMAGE", CType(100, Int16))> _
    Public Overridable Property OnBgImage() As String
        Get
            If strOnBgImage Is Nothing Then
                Return ""
            Else
                Return strOnBgImage
            End If
        End Get
        Set(ByVal Value As String)
            strOnBgImage = Value
        End Set
    End Property

    ''' <summary>
    ''' A single border color alongside the grouped OfBdColor and OnBdColor, and each of the three
    ''' is stored separately.
    ''' </summary>
    <DAOProperty("MPT_C_BD_COLOR", CType(11, Int16))> _
    Public Overridable Property BdColor() As String
        Get
            If strBdColor Is Nothing Then
                Return ""
            Else
                Return strBdColor
            End If
        End Get
        Set(ByVal Value As String)
            strBdColor = Value
        End Set
    End Property

    <DAOProperty("MPT_N_BD_WIDTH")> _
    Public Overridable Property BdWidth() As Int16
        Get
            Return intBdWidth

        End Get
        Set(ByVal Value As Int16)
            intBdWidth = Value

        End Set
    End Property

    ''' <summary>
    ''' Size is text, not a number, so any units or keywords in the string pass through unchanged.
    ''' </summary>
    <DAOProperty("MPT_C_FNT_SIZE", CType(11, Int16))> _
    Public Overridable Property FntSize() As String
        Get
            If strFntSize Is Nothing Then
                Return ""
            Else
                Return strFntSize
            End If
        End Get
        Set(ByVal Value As String)
            strFntSize = Value
        End Set
    End Property

    <DAOProperty("MPT_C_FNT_STYLE", CType(11, Int16))> _
    Public Overridable Property FntStyle() As String
        Get
            If strFntStyle Is Nothing Then
                Return ""
            Else
                Return strFntStyle
            End If
        End Get
        Set(ByVal Value As String)
            strFntStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as text, so the stored value is kept verbatim and no Boolean conversion takes place.
    ''' </summary>
    <DAOProperty("MPT_C_FNT_BOLD", CType(11, Int16))> _
    Public Overridable Property FntBold() As String
        Get
            If strFntBold Is Nothing Then
                Return ""
            Else
                Return strFntBold
            End If
        End Get
        Set(ByVal Value As String)
            strFntBold = Value
        End Set
    End Property

    ''' <summary>
    ''' The longest font setting by attribute, at 60, yet the setter still keeps any length.
    ''' </summary>
    <DAOProperty("MPT_C_FNT_NAME", CType(60, Int16))> _
    Public Overridable Property FntName() As String
        Get
            If strFntName Is Nothing Then
                Return ""
            Else
                Return strFntName
            End If
        End Get
        Set(ByVal Value As String)
            strFntName = Value
        End Set
    End Property

    ''' <summary>
    ''' The attribute gives 12 here, one more than the other font settings, but the setter keeps any
    ''' length.
    ''' </summary>
    <DAOProperty("MPT_C_FNT_DECORATION", CType(12, Int16))> _
    Public Overridable Property FntDecoration() As String
        Get
            If strFntDecoration Is Nothing Then
                Return ""
            Else
                Return strFntDecoration
            End If
        End Get
        Set(ByVal Value As String)
            strFntDecoration = Value
        End Set
    End Property

    <DAOProperty("MPT_C_SUBIMAGE", CType(100, Int16))> _
    Public Overridable Property SubImage() As String
        Get
            If strSubImage Is Nothing Then
                Return ""
            Else
                Return strSubImage
            End If
        End Get
        Set(ByVal Value As String)
            strSubImage = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 and is stored as given, negative values included.
    ''' </summary>
    <DAOProperty("MPT_N_SUBIMAGEPADDING")> _
    Public Overridable Property SubImagePadding() As Int16
        Get
            Return intSubImagePadding

        End Get
        Set(ByVal Value As Int16)
            intSubImagePadding = Value

        End Set
    End Property

    <DAOProperty("MPT_C_SUBIMAGEPOSITION", CType(15, Int16))> _
    Public Overridable Property SubImagePosition() As String
        Get
            If strSubImagePosition Is Nothing Then
                Return ""
            Else
                Return strSubImagePosition
            End If
        End Get
        Set(ByVal Value As String)
            strSubImagePosition = Value
        End Set
    End Property


    <DAOProperty("MPT_C_SEPCOLOR", CType(11, Int16))> _
    Public Overridable Property SeparatorColor() As String
        Get
            If strSeparatorColor Is Nothing Then
                Return ""
            Else
                Return strSeparatorColor
            End If
        End Get
        Set(ByVal Value As String)
            strSeparatorColor = Value
        End Set
    End Property

    ''' <summary>
    ''' SeparatorSize and SeparatorPadding default to 0 when never set.
    ''' </summary>
    <DAOProperty("MPT_N_SEPSIZE")> _
    Public Overridable Property SeparatorSize() As Int16
        Get
            Return intSeparatorSize

        End Get
        Set(ByVal Value As Int16)
            intSeparatorSize = Value

        End Set
    End Property

    <DAOProperty("MPT_N_SEPPADDING")> _
    Public Overridable Property SeparatorPadding() As Int16
        Get
            Return intSeparatorPadding

        End Get
        Set(ByVal Value As Int16)
            intSeparatorPadding = Value

        End Set
    End Property

    Private _Styles As IList(Of MenuStyle)

    ''' <summary>
    ''' Nothing until assigned, and Styles treats a Nothing or empty SelStyles as contributing no
    ''' entries.
    ''' </summary>
    Private _SelStyles As IList(Of MenuStyle)
    ''' <summary>
    ''' OneToMany from this pattern to MenuStyle rows in WFMST_MENUSTYLE, linked through the
    ''' MST_N_SELPATTERNID column that MenuStyle.SelPattern also maps.
    ''' </summary>
    <DAOProperty("MST_N_SELPATTERNID"), DAORelationship(DAORelationships.OneToMany, GetType(MenuStyle), "WFMST_MENUSTYLE", "", DAOCascade.None, True, False)> _
    Public Overridable Property SelStyles() As IList(Of MenuStyle)
        Get
            Return _SelStyles
        End Get
        Set(ByVal Value As IList(Of MenuStyle))
            _SelStyles = Value
        End Set
    End Property

    Private _SubStyles As IList(Of MenuStyle)
    ''' <summary>
    ''' Same mapping shape as SelStyles, but through MST_N_SUBPATTERNID, the column behind
    ''' MenuStyle.SubPattern.
    ''' </summary>
    <DAOProperty("MST_N_SUBPATTERNID"), DAORelationship(DAORelationships.OneToMany, GetType(MenuStyle), "WFMST_MENUSTYLE", "", DAOCascade.None, True, False)> _
    Public Overridable Property SubStyles() As IList(Of MenuStyle)
        Get
            Return _SubStyles
        End Get
        Set(ByVal Value As IList(Of MenuStyle))
            _SubStyles = Value
        End Set
    End Property


    Private _RootStyles As IList(Of MenuStyle)
    ''' <summary>
    ''' Joined through MST_N_ROOTPATTERNID, the column behind MenuStyle.RootPattern, and these
    ''' entries lead the merged Styles list.
    ''' </summary>
    <DAOProperty("MST_N_ROOTPATTERNID"), DAORelationship(DAORelationships.OneToMany, GetType(MenuStyle), "WFMST_MENUSTYLE", "", DAOCascade.None, True, False)> _
    Public Overridable Property RootStyles() As IList(Of MenuStyle)
        Get
            Return _RootStyles
        End Get
        Set(ByVal Value As IList(Of MenuStyle))
            _RootStyles = Value
        End Set
    End Property


    ''' <summary>
    ''' Combines the three lists into one: root first, then sub, then selected, skipping any
    ''' style already present with the same Id. The merge adds into a copy of the root list (or
    ''' of the sub list when root is empty), so RootStyles and SubStyles keep their own entries.
    ''' Example: root {1}, sub {2, 1} and selected {3} give {1, 2, 3}, and RootStyles stays {1}.
    ''' </summary>
    Public Overridable ReadOnly Property Styles() As IList(Of MenuStyle)
        Get

            Dim ls As IList(Of MenuStyle)

            ' Records that the root styles became the base, so the sub styles still need merging.
            ' When the sub styles are the base, that merge is skipped because they are already in
            ' the list.
            Dim ris As Boolean = False


            ' Root is checked before sub, and this decides the order, since the base list's
            ' entries come first in the result.
            If _RootStyles IsNot Nothing AndAlso _RootStyles.Count > 0 Then
                ls = New List(Of MenuStyle)(_RootStyles)
                ris = True
            ElseIf _SubStyles IsNot Nothing AndAlso _SubStyles.Count > 0 Then
                ls = New List(Of MenuStyle)(_SubStyles)
            Else
                ' With no root or sub entries, the selected list is returned as is, not copied.
                ' The result may then be Nothing, and edits to it change SelStyles.
                Return _SelStyles
            End If

            ' Example: with root {1, 2} and sub {2, 4}, ls starts as {1, 2}. Contains finds Id 2
            ' already present, so only 4 is added, giving {1, 2, 4}.
            If ris AndAlso _SubStyles IsNot Nothing AndAlso _SubStyles.Count > 0 Then

                For i As Int16 = 0 To _SubStyles.Count - 1
                    ' Contains uses MenuStyle.Equals, so a different object with an existing Id is
                    ' still skipped. Each check scans the whole list, so the cost of the merge
                    ' grows with the square of its size.
                    If Not ls.Contains(_SubStyles(i)) Then
                        ls.Add(_SubStyles(i))
                    End If
                Next
            End If

            ' Runs whichever list was the base. Example: with root empty, sub {5} and selected {5,
            ' 6}, ls starts as {5}, Id 5 is skipped and 6 is added, giving {5, 6}.
            If _SelStyles IsNot Nothing AndAlso _SelStyles.Count > 0 Then
                For i As Int16 = 0 To _SelStyles.Count - 1
                    If Not ls.Contains(_SelStyles(i)) Then
                        ls.Add(_SelStyles(i))
                    End If
                Next
            End If

            ' Callers get a copy, so adding to the result leaves RootStyles and SubStyles as they
            ' are.
            Return ls

        End Get
    End Property


End Class
