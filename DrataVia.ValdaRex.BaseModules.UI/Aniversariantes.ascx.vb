' Shows a list of people with birthdays in one of two views, a scrolling Telerik rotator or a
' paged Telerik grid, depending on the "showscroll" setting. MetadataCollection declares the
' configurable settings, and their stored values are read back through GetMetaValue throughout the
' control. AniversariantesList loads the people and caches them for the day. Page_Load builds the
' chosen view once per initialization or refresh request, and hides the module when the list is
' empty. Binding raises the ItemCreated handlers, which fill each row or frame with a photo, a
' name or mailto link, the birthdate without its year, the weekday and the department.
#Region " Imports "
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports DrataVia.ValdaRex.ValueObjects

#End Region

Partial Public Class Birthdates
    Inherits BaseModulesFactory

    ''' <summary>
    ''' Declared WithEvents so that the ItemCreated handlers further down can attach to these
    ''' controls through Handles clauses.
    ''' </summary>
    Protected WithEvents MainRotator As Telerik.Web.UI.RadRotator
    Protected WithEvents MainGrid As Telerik.Web.UI.RadGrid

    Public Sub New()
    End Sub

#Region " Properties "

    Public Overrides ReadOnly Property Interactive As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleGUID As String
        Get
            Return "94D89985-C340-4820-B2DF-3DC8DDABF826"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleName As String
        Get
            Return "birthdates"
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh list on every read. Each entry's name is the key that GetMetaValue uses
    ''' later, and its default applies until the module is configured.
    ''' </summary>
    Public Overrides ReadOnly Property MetadataCollection As List(Of ValdaRex.ValueObjects.Modules.Metadata)
        Get
            Dim metadataList As New List(Of ValdaRex.ValueObjects.Modules.Metadata)
            ' When this is true, Page_Load uses the rotator; when it is false, Page_Load uses the
            ' grid.
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckBox, "showscroll", False)

            Dim listMeta As ValdaRex.ValueObjects.Modules.Metadata
            listMeta = New ValdaRex.ValueObjects.Modules.Metadata
            listMeta.DefaultValue = 1
            listMeta.InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.DropDownList
            listMeta.PropertyName = "listmode"
            listMeta.PropertyTitle = "listmode"
            ' Replaces the 1 assigned a few lines above, so the default that stays is 0, the value
            ' of the "daily" item.
            listMeta.DefaultValue = 0
            listMeta.Validation = ""
            listMeta.ListItems = New List(Of ListItem)
            ' The item values 0, 1 and 2 are converted through CShort to
            ' ValueObjects.Constants.ListMode when AniversariantesList loads the data.
            listMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("daily"), (0).ToString()))
            listMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("weekly"), (1).ToString()))
            listMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("monthly"), (2).ToString()))
            metadataList.Add(listMeta)

            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckBox, "showweekdays", True)
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckBox, "showarea", False)
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckBox, "showimage", True)
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.CheckBox, "mailtolink", False)
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.TextBox, "filterarea", "")
            ' 0 turns paging off in PrepareGrid; any positive value becomes the page size.
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Numeric, "listcount", 0)
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Numeric, "imageheight", 100)
            ' A value of 10 or less, including this default of 0, makes the rotator fall back to
            ' fixed heights and stops the grid from scrolling.
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Numeric, "height", 0)

            listMeta = New ValdaRex.ValueObjects.Modules.Metadata
            listMeta.DefaultValue = 0
            listMeta.InputType = ValdaRex.ValueObjects.Modules.Metadata.InputTypes.DropDownList
            listMeta.PropertyName = "pagermode"
            listMeta.PropertyTitle = "pagermode"
            ' Replaces the 0 set above, so the default is 1, the value of the "top" item.
            listMeta.DefaultValue = 1
            listMeta.Validation = ""
            listMeta.ListItems = New List(Of ListItem)
            listMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("top"), (1).ToString()))
            listMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("bottom"), (0).ToString()))
            listMeta.ListItems.Add(New ListItem(Management.MngGlossary.GetText("topbottom"), (2).ToString()))
            metadataList.Add(listMeta)

            ' Given in seconds. PrepareRotator multiplies it by 1000, so the default of 5 gives
            ' frames lasting 5000 ms.
            AddMetaData(metadataList, ValdaRex.ValueObjects.Modules.Metadata.InputTypes.Numeric, "transitiontime", 5)
            Return metadataList
        End Get
    End Property

    ''' <summary>
    ''' Each read rebuilds the key and looks in the cache, so Page_Load and
    ''' PrepareRotator/PrepareGrid both read the same cached list within a request.
    ''' </summary>
    Public ReadOnly Property AniversariantesList As IEnumerable(Of ValueObjects.Birthdates)
        Get
            Dim list As IEnumerable(Of ValueObjects.Birthdates)
            ' The key has the form WFAniver.yyyyMMdd.<listmode>.<control ID>.<filterarea>. The
            ' list is therefore reloaded once per calendar day and kept apart for each list
            ' mode, each module instance and each filterarea value.
            Dim cacheKey As String = String.Format("WFAniver.{0}.{1}.{2}.{3}", Now.ToString("yyyyMMdd"), Integer.Parse(GetMetaValue("listmode").ToString()), Me.ID, GetMetaValue("filterarea").ToString())
            ' When there is no cache entry, GetFromCache yields Nothing and the cast keeps
            ' Nothing, which sends execution into the load branch below.
            list = DirectCast(Library.CacheManagement.GetFromCache(cacheKey), IEnumerable(Of ValueObjects.Birthdates))
            If list Is Nothing Then
                ' "listmode" goes through CShort before the enum cast, so its stored value must be
                ' numeric. The filter text is passed through exactly as configured.
                list = Management.Birthdates.List(CType(CShort(GetMetaValue("listmode")), ValueObjects.Constants.ListMode), GetMetaValue("filterarea").ToString(), 0)
                Library.CacheManagement.SaveToCache(cacheKey, list)
            End If
            Return list
        End Get
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Loads page.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">Event arguments.</param>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Any exception here, including a failed Boolean.Parse of a setting, is only raised as a
        ' monitoring event. The module then stays in whatever state it had reached.
        Try
            ' Outside visualization and edit requests, the control does nothing at all.
            If ValdaRex.Management.Settings.Request.IsVisualizationMode OrElse ValdaRex.Management.Settings.Request.IsEditMode Then
                ' The ViewState flag separates the first build from later postbacks. A refresh
                ' request forces a rebuild even when the flag is already set.
                If (Me.ViewState("Initialized") Is Nothing) Or ValdaRex.Management.Settings.Request.NeedsRefresh Then
                    Me.ViewState.Add("Initialized", True)
                    ' For these administrative actions the module stays visible even with no
                    ' birthdays, so it can still be configured or managed.
                    Select Case ValdaRex.Management.Settings.Request.Action
                        Case RequestSettings.RequestAction.Configuration,
                                        RequestSettings.RequestAction.ChangeModulePermissions,
                                        RequestSettings.RequestAction.OpenAttachment,
                                        RequestSettings.RequestAction.AutoTranslation
                            ' Continue.  We don't want to hide the module in this type of action
                        Case Else
                            ' An empty list hides the module and returns before either view is
                            ' prepared or bound.
                            If Me.AniversariantesList.Count = 0 Then
                                HideMe()
                                Exit Sub
                            End If
                    End Select


                    ' Boolean.Parse accepts only text equal to True or False, ignoring case. Any
                    ' other stored text throws, and the Catch block handles it.
                    If Boolean.Parse(GetMetaValue("showscroll").ToString()) Then
                        PrepareRotator()
                    Else
                        PrepareGrid()
                    End If

                Else
                    ' On postbacks after initialization only the grid is rebound from the cached
                    ' list; the rotator is not touched here.
                    If Boolean.Parse(GetMetaValue("showscroll").ToString()) = False Then
                        BindGrid()
                    End If

                End If

            End If

        Catch ex As Exception
            Monitoring.Events.Raise(Monitoring.EventTypes.Error, "Aniversariantes.ascx.Page_Load()", ex.ToString, Monitoring.EventCodes.UnhandledException, Nothing)
        End Try
    End Sub


#End Region

#Region " Methods "


#Region " Rotator "

    Private Sub PrepareRotator()
        ' A height above 10 px sets the item height, and the rotator is made 10 px taller. For
        ' example, a height of 200 gives items of 200 px in a 210 px rotator. Otherwise the sizes
        ' are fixed at 100 and 110.
        If CInt(GetMetaValue("height")) > 10 Then
            MainRotator.ItemHeight = Unit.Pixel(CInt(GetMetaValue("height")))
            MainRotator.Height = Unit.Pixel(CInt(GetMetaValue("height")) + 10)
        Else
            MainRotator.Height = Unit.Pixel(110)
            MainRotator.ItemHeight = Unit.Pixel(100)
        End If
        MainRotator.ScrollDirection = Telerik.Web.UI.RotatorScrollDirection.Up
        ' Values of 0 or 1 fall back to 2500 ms, and larger values are taken as whole seconds.
        If CInt(GetMetaValue("transitiontime")) > 1 Then
            MainRotator.FrameDuration = CInt(GetMetaValue("transitiontime")) * 1000
        Else
            MainRotator.FrameDuration = 2500
        End If

        ' DataBind raises MainRotator_ItemCreated for each person, which fills each frame.
        MainRotator.DataSource = AniversariantesList
        MainRotator.DataBind()
        MainRotator.Visible = True
        MainRotator.Enabled = True

        ' The grid is switched off so that only one of the two views renders.
        MainGrid.Visible = False
        MainGrid.Enabled = False
    End Sub


#End Region

#Region " Grid "

    Private Sub PrepareGrid()
        ' With a height above 10 px the grid gets a fixed pixel height, scrolls inside it and
        ' keeps its headers in place. Otherwise it grows with its rows.
        If CInt(GetMetaValue("height")) > 10 Then
            MainGrid.Height = Unit.Pixel(CInt(GetMetaValue("height")))
            MainGrid.ClientSettings.Scrolling.AllowScroll = True
            MainGrid.ClientSettings.Scrolling.UseStaticHeaders = True
        Else
            MainGrid.ClientSettings.Scrolling.AllowScroll = False
        End If
        ' Columns are addressed by position: 0 photo, 1 name, 2 birthdate, 3 weekday, 4 area.
        ' Reordering the markup columns would change which header and visibility setting each one
        ' receives.
        MainGrid.Columns(1).HeaderText = Globalization.Glossary.GetText("name", Nothing)
        MainGrid.Columns(2).HeaderText = Management.MngGlossary.GetText("birthdate")
        MainGrid.Columns(3).HeaderText = Management.MngGlossary.GetText("weekday")
        MainGrid.Columns(4).HeaderText = Management.MngGlossary.GetText("area")
        MainGrid.Columns(0).Visible = Convert.ToBoolean(GetMetaValue("showimage"))


        MainGrid.Columns(3).Visible = CBool(GetMetaValue("showweekdays"))
        MainGrid.Columns(4).Visible = CBool(GetMetaValue("showarea"))
        ' The AndAlso check keeps CInt from running on a blank value. For example, listcount 5
        ' with 12 people gives three pages.
        If Not String.IsNullOrWhiteSpace(CStr(GetMetaValue("listcount"))) AndAlso CInt(GetMetaValue("listcount")) > 0 Then
            MainGrid.PageSize = CInt(GetMetaValue("listcount"))
            MainGrid.PagerStyle.PagerTextFormat = Management.MngGlossary.GetText("pagertext")
            ' Only Bottom and BottomTop are mapped explicitly; every other value places the pager
            ' at the top.
            Select Case CType(GetMetaValue("pagermode"), ValueObjects.Constants.PagerMode)
                Case ValueObjects.Constants.PagerMode.Bottom
                    MainGrid.PagerStyle.Position = GridPagerPosition.Bottom
                Case ValueObjects.Constants.PagerMode.BottomTop
                    MainGrid.PagerStyle.Position = GridPagerPosition.TopAndBottom
                Case Else
                    MainGrid.PagerStyle.Position = GridPagerPosition.Top
            End Select

            ' Uses numeric and next/previous buttons, and leaves out the page-size drop-down so
            ' that users cannot override listcount.
            MainGrid.PagerStyle.Mode = GridPagerMode.NextPrevAndNumeric
            MainGrid.PagerStyle.ShowPagerText = True
            MainGrid.PagerStyle.PageSizeControlType = PagerDropDownControlType.None
            MainGrid.AllowPaging = True

        Else
            ' With listcount at 0 or blank, all people appear on a single page.
            MainGrid.AllowPaging = False
        End If
        MainGrid.DataSource = Me.AniversariantesList
        MainGrid.DataBind()
        MainGrid.Visible = True
        MainGrid.Enabled = True

        ' The rotator is switched off so that only the grid renders.
        MainRotator.Visible = False
        MainRotator.Enabled = False
    End Sub

#End Region

#Region " General "

    ''' <summary>
    ''' Provides a link to send email to a specific person
    ''' </summary>
    ''' <param name="person">Person object.</param>
    ''' <returns>Returns string to be bound as url link for the source person</returns>
    Private Function CreateMailToUrl(person As ValueObjects.Birthdates) As String
        ' Returns an empty string unless mail links are enabled, a person is given, and both the
        ' glossary template and the person's email are non-blank. Callers treat the empty string
        ' as meaning "no link".
        Dim mailtourl As String = String.Empty
        If Convert.ToBoolean(GetMetaValue("mailtolink")) AndAlso person IsNot Nothing Then
            ' Set mailto link
            Dim templateLink As String = Management.MngGlossary.GetText("mailtotemplate")

            If Not String.IsNullOrWhiteSpace(templateLink) AndAlso Not String.IsNullOrWhiteSpace(person.Email) Then
                ' The person's email is placed into the template's {0} placeholder.
                mailtourl = String.Format(templateLink, person.Email)
            End If
        End If
        Return mailtourl
    End Function


    ''' <summary>
    ''' Creates label or link for user name
    ''' </summary>
    ''' <param name="namePlaceHolder">Placeholder to add control.</param>
    ''' <param name="person">Person object.</param>
    Private Sub CreateNameLabel(namePlaceHolder As PlaceHolder, person As ValueObjects.Birthdates)
        ' Adds nothing when either argument is Nothing.
        If namePlaceHolder IsNot Nothing AndAlso person IsNot Nothing Then

            Dim mailtoURL As String = CreateMailToUrl(person)
            ' With a mailto URL the name becomes a clickable link; without one it is shown as
            ' plain text.
            If Not String.IsNullOrWhiteSpace(mailtoURL) Then
                Dim lblNome = New HyperLink With {
                    .Text = person.Name,
                    .NavigateUrl = mailtoURL
                }
                namePlaceHolder.Controls.Add(lblNome)
            Else
                Dim lblNome = New Label With {
                    .Text = person.Name
                }
                namePlaceHolder.Controls.Add(lblNome)
            End If

        End If
    End Sub


    ''' <summary>
    '''    adiciona controle de imagem para list
    ''' </summary>
    ''' <param name="imgPlaceHolder">PLaceholder</param>
    ''' <param name="person">Person: Colaborador ou Contato</param>
    Private Sub CreatePersonImage(imgPlaceHolder As PlaceHolder, person As ValueObjects.Birthdates)
        ' All four conditions must hold. With "showimage" off or no image name, the placeholder
        ' stays empty.
        If person IsNot Nothing AndAlso imgPlaceHolder IsNot Nothing AndAlso Convert.ToBoolean(GetMetaValue("showimage")) AndAlso Not String.IsNullOrWhiteSpace(person.UserImage) Then

            Dim mailtoURL As String = CreateMailToUrl(person)
            ' The physical root is joined directly to UserId without a separator, so the
            ' configured path must end with one. The image file sits in a folder named after the
            ' user id.
            Dim filePath As String = String.Format("{0}{1}\{2}", ValdaRex.Management.Settings.AppSettings.Paths.UsersPhysical, person.UserId, person.UserImage)
            ' If the file is missing, nothing is added, even though the person has an image name.
            If Library.Files.FileExists(filePath) Then
                ' The bitmap is opened only to read its dimensions and is disposed right after the
                ' ratio is taken.
                Dim imgFoto As Drawing.Bitmap = New Drawing.Bitmap(filePath)
                ' This is the web path to the same file, built with "/" for use as an image URL.
                Dim fotoPath As String = String.Format("{0}{1}/{2}", ValdaRex.Management.Settings.AppSettings.Paths.Users, person.UserId, person.UserImage)

                ' VB's / operator divides Integers as Double. For example, a 300x200 photo gives
                ' 1.5; with imageheight 100 the width is 150. A 333x500 photo gives 0.666 and,
                ' after Int truncation, a width of 66.
                Dim proportion As Double = imgFoto.Width / imgFoto.Height
                imgFoto.Dispose()
                Dim imageHeight As Unit = Unit.Pixel(CInt(Me.GetMetaValue("imageheight")))
                Dim imageWidth As Unit = Unit.Pixel(CInt(Int(imageHeight.Value * proportion)))

                Dim imgAniversariante As New Image With {
                    .ImageUrl = fotoPath,
                    .Height = imageHeight,
                    .CssClass = "photo",
                    .Width = imageWidth
                }

                ' When a mail link exists, the photo is wrapped in the same mailto link as the
                ' name.
                If Not String.IsNullOrWhiteSpace(mailtoURL) Then
                    ' Genera HyperLink
                    Dim lnkImage As New HyperLink With {
                        .NavigateUrl = mailtoURL
                    }
                    lnkImage.Controls.Add(imgAniversariante)
                    imgPlaceHolder.Controls.Add(lnkImage)
                Else
                    'Genera Image
                    imgPlaceHolder.Controls.Add(imgAniversariante)
                End If
            End If
        End If
    End Sub

#End Region

#Region " Public functions "

    ''' <summary>
    ''' Returns the localized week day name for a date.
    ''' </summary>
    ''' <param name="dtDate">Date param. </param>
    ''' <returns></returns>
    Public Function GetWeekday(ByVal dtDate As DateTime) As String

        Dim dayName As String

        ' Maps each DayOfWeek to a glossary key so the name follows the configured language.
        Select Case dtDate.DayOfWeek
            Case DayOfWeek.Sunday
                dayName = Management.MngGlossary.GetText("sunday")
            Case DayOfWeek.Monday
                dayName = Management.MngGlossary.GetText("monday")
            Case DayOfWeek.Tuesday
                dayName = Management.MngGlossary.GetText("tuesday")
            Case DayOfWeek.Wednesday
                dayName = Management.MngGlossary.GetText("wednesday")
            Case DayOfWeek.Thursday
                dayName = Management.MngGlossary.GetText("thursday")
            Case DayOfWeek.Friday
                dayName = Management.MngGlossary.GetText("friday")
            Case DayOfWeek.Saturday
                dayName = Management.MngGlossary.GetText("saturday")
            Case Else
                dayName = ""
        End Select

        Return dayName
    End Function

#End Region

#End Region


#Region " Private Methods "

    ''' <summary>
    ''' Used on postbacks. It only reassigns the data source and binds; the column, height and
    ''' paging setup from PrepareGrid is not repeated.
    ''' </summary>
    Private Sub BindGrid()
        MainGrid.DataSource = AniversariantesList
        MainGrid.DataBind()
    End Sub

    ''' <summary>
    ''' this code will format the body for grid list. The items are cretead programatically
    ''' </summary>
    Private Sub MainGrid_ItemCreated(sender As Object, e As Telerik.Web.UI.GridItemEventArgs) Handles MainGrid.ItemCreated
        ' Header, footer and pager items are skipped; only data rows and alternating rows are
        ' filled.
        If Not (e.Item.ItemType = Telerik.Web.UI.GridItemType.Item OrElse e.Item.ItemType = Telerik.Web.UI.GridItemType.AlternatingItem) Then
            Exit Sub
        End If

        ' read dataSource 
        Dim aniversariante As ValueObjects.Birthdates
        ' DataItem is set only while binding, so items created without data are left alone.
        If e.Item.DataItem Is Nothing Then
            Exit Sub
        End If
        ' BirthDate is read through .Value below, so every person must have a birthdate; otherwise
        ' the Nullable access throws.
        aniversariante = DirectCast(e.Item.DataItem, ValueObjects.Birthdates)

        ' Mount Name and Image
        ' nome e foto
        CreatePersonImage(CType(e.Item.FindControl("phfoto"), PlaceHolder), aniversariante)
        CreateNameLabel(CType(e.Item.FindControl("phnome"), PlaceHolder), aniversariante)


        ' Aniversariante BD Name 
        If True Then
            ' Define Birthdate
            Dim lblAniversario As Label
            lblAniversario = DirectCast(e.Item.FindControl("lblaniversario"), Label)

            ' Removes "/" followed by the year from the short date. For a dd/MM/yyyy format this
            ' leaves dd/MM. If the year is not preceded by a slash in the format, it stays in the
            ' text.
            lblAniversario.Text = Library.DateTime.ToShortDate(aniversariante.BirthDate.Value).Replace("/" & aniversariante.BirthDate.Value.Year, "")
        End If

        'Define Weekday, verifica parametro visible
        If True Then
            Dim lblDiaSemana As Label
            lblDiaSemana = DirectCast(e.Item.FindControl("lbldiasemana"), Label)
            If CBool(GetMetaValue("showweekdays")) Then
                ' The weekday is taken from this year's anniversary. For someone born on 29
                ' February, when the current year's number is not divisible by 4, the 28th is used
                ' so that the DateTime constructor receives a valid day.
                If aniversariante.BirthDate.Value.Month.Equals(2) AndAlso aniversariante.BirthDate.Value.Day.Equals(29) AndAlso Now.Year() Mod 4 <> 0 Then
                    lblDiaSemana.Text = GetWeekday(New DateTime(Now.Year(), aniversariante.BirthDate.Value.Month, aniversariante.BirthDate.Value.Day - 1))
                Else
                    lblDiaSemana.Text = GetWeekday(New DateTime(Now.Year(), aniversariante.BirthDate.Value.Month, aniversariante.BirthDate.Value.Day))
                End If
                lblDiaSemana.Visible = True
            Else
                lblDiaSemana.Visible = False
            End If
        End If

        ' Department
        If True Then
            Dim lblSetor As Label
            lblSetor = DirectCast(e.Item.FindControl("lblSetor"), Label)
            ' The department name is written only when "showarea" is on; otherwise the label is
            ' hidden.
            If CBool(GetMetaValue("showarea")) Then
                lblSetor.Text = aniversariante.DepartmentName
                lblSetor.Visible = True
            Else
                lblSetor.Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills each rotator frame with the same steps as the grid rows. There is no item-type check,
    ''' because every rotator item carries a person.
    ''' </summary>
    Private Sub MainRotator_ItemCreated(sender As Object, e As Telerik.Web.UI.RadRotatorEventArgs) Handles MainRotator.ItemCreated
        Dim aniversariante As ValueObjects.Birthdates

        ' Items created without a bound data item are skipped, as in the grid handler.
        If e.Item.DataItem Is Nothing Then
            Exit Sub
        End If
        aniversariante = DirectCast(e.Item.DataItem, ValueObjects.Birthdates)

        ' FOTO -----------------------------------------------------------------
        CreatePersonImage(CType(e.Item.FindControl("phfoto"), PlaceHolder), aniversariante)

        ' Nome --------------------------------------------
        ' nome / link mailto
        CreateNameLabel(CType(e.Item.FindControl("phnome"), PlaceHolder), aniversariante)


        ' Aniversariante BD Name 
        If True Then
            ' Define Birthdate
            Dim lblAniversario As Label
            lblAniversario = DirectCast(e.Item.FindControl("lblaniversario"), Label)

            ' Same year-stripping as in the grid: a dd/MM/yyyy short date becomes dd/MM.
            lblAniversario.Text = Library.DateTime.ToShortDate(aniversariante.BirthDate.Value).Replace("/" & aniversariante.BirthDate.Value.Year, "")
        End If

        'Define Weekday, verifica parametro visible
        If True Then
            Dim lblDiaSemana As Label
            lblDiaSemana = DirectCast(e.Item.FindControl("lbldiasemana"), Label)
            If CBool(GetMetaValue("showweekdays")) Then
                ' The same 29 February fallback as in the grid: in a year whose number is not
                ' divisible by 4, the 28th is used.
                If aniversariante.BirthDate.Value.Month.Equals(2) AndAlso aniversariante.BirthDate.Value.Day.Equals(29) AndAlso Now.Year() Mod 4 <> 0 Then
                    lblDiaSemana.Text = GetWeekday(New DateTime(Now.Year(), aniversariante.BirthDate.Value.Month, aniversariante.BirthDate.Value.Day - 1))
                Else
                    lblDiaSemana.Text = GetWeekday(New DateTime(Now.Year(), aniversariante.BirthDate.Value.Month, aniversariante.BirthDate.Value.Day))
                End If
                lblDiaSemana.Visible = True
            Else
                lblDiaSemana.Visible = False
            End If
        End If

        ' Department
        If True Then
            Dim lblSetor As Label
            lblSetor = DirectCast(e.Item.FindControl("lblSetor"), Label)
            ' Department text is shown only when "showarea" is enabled.
            If CBool(GetMetaValue("showarea")) Then
                lblSetor.Text = aniversariante.DepartmentName
                lblSetor.Visible = True
            Else
                lblSetor.Visible = False
            End If

        End If

    End Sub

#End Region

End Class
