' Runs a step-by-step web page that lists software packages from an update list, lets the user
' tick the ones to fetch, and then shows download progress. The Session item "page" holds the
' current step: start_page, get_files, updates_list, updates_review or updates_install. On each
' postback Page_Load rebuilds the package table for that step, and only then do the Next,
' Previous, More and Cancel handlers read its checkboxes and move on through Navigate_Page.
' GetFiles and LoadUpdatesFile fill UpdatesFileLines, LoadItems draws it filtered by edition, and
' the install step copies the chosen lines into updates2\DownloadPending.txt. Pending state lives
' in pending.txt and DownloadPending.txt, which LoadPendingFile and LoadDownloadFile read back,
' and the status view polls with meta refresh tags until DownLoading turns False.
Imports Scheduler
Imports System.Drawing.Color
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Threading
Partial Public Class _WebForm1
    Inherits System.Web.UI.Page
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead

#Region "Web Form Designer Generated Code"
    Protected WithEvents LblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents ButNext As System.Web.UI.WebControls.Button
    Protected WithEvents ButPrev As System.Web.UI.WebControls.Button
    Protected WithEvents ButMore As System.Web.UI.WebControls.Button
    Protected WithEvents ButCancelPending As System.Web.UI.WebControls.Button
    Protected WithEvents LabelHelp As System.Web.UI.WebControls.Label
    Protected WithEvents KeyTable As System.Web.UI.WebControls.Table
    Protected WithEvents PlaceHolder1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder2 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents LblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Lines read from updates2\pending.txt by LoadPendingFile. IsPending matches a package name
    ''' against the first comma field of each line, and the array always ends with one empty slot.
    ''' </summary>
    Dim pendingparts() As String
    ''' <summary>
    ''' Lines read from updates2\DownloadPending.txt by LoadDownloadFile and searched by
    ''' IsDownloadPending, with the same trailing empty slot as pendingparts.
    ''' </summary>
    Dim downloadparts() As String
    ''' <summary>
    ''' Set in Page_Load from hs.GetAppPath. LoadItems uses it to find package files and icons, and
    ''' Navigate_Page uses it to find DownloadPending.txt.
    ''' </summary>
    Dim app_path As String = ""
    ''' <summary>
    ''' Cart link template taken from a CARTURL section line in LoadItems. Each row's product id
    ''' replaces the &lt;SKU&gt; token in it.
    ''' </summary>
    Dim Cart_URL As String = ""

#End Region
    ''' <summary>
    ''' Header cell with bold, white, left-aligned 10-point Verdana text. LoadItems uses it for the
    ''' title row and for section and subcategory rows, and resizes the font per row.
    ''' </summary>
    Public Class cell_sub_title
        Inherits TableCell
        Public Sub New()
            Me.Font.Name = "Verdana"
            Me.Font.Bold = True
            Me.ForeColor = Drawing.Color.White
            HorizontalAlign = HorizontalAlign.Left
            Me.Font.Size = FontUnit.Point(10)
        End Sub
    End Class
    ''' <summary>
    ''' Same styling as cell_sub_title.
    ''' </summary>
    Public Class cell_item
        Inherits TableCell
        Public Sub New()
            Me.Font.Name = "Verdana"
            Me.Font.Bold = True
            Me.ForeColor = Drawing.Color.White
            HorizontalAlign = HorizontalAlign.Left
            Me.Font.Size = FontUnit.Point(10)
        End Sub
    End Class
    ''' <summary>
    ''' Bold black 10-point variant, with no alignment set.
    ''' </summary>
    Public Class cell_title
        Inherits TableCell
        Public Sub New()
            Me.Font.Name = "Verdana"
            Me.Font.Bold = True
            Me.ForeColor = Drawing.Color.Black
            Me.Font.Size = FontUnit.Point(10)
        End Sub
    End Class
    ''' <summary>
    ''' Connects to the host object and checks rights. It then starts the wizard, serves the
    ''' download status view, or on postback rebuilds the package table for the current step. The
    ''' checkboxes are created in code, so they must be added again here with the same IDs before
    ''' ButNext_Click or Navigate_Page read their Checked values.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim w As WebControls.Unit = New WebControls.Unit(442, UnitType.Pixel)
        Dim P As _WebForm1 = sender
        Try
            ' The object may come in through Context.Items. Otherwise the shared hs field of the
            ' global application class is used.
            hs = P.Context.Items("Content")
            If hs Is Nothing Then
                hs = CType(ASP.global_asax.hs, Scheduler.hsapplication)
                ' If both are Nothing, a message is written but execution goes on. The GetAppPath
                ' call below then throws on the Nothing reference, and the Catch disables every
                ' button.
                If hs Is Nothing Then
                    Response.Write("Could not get access to BravoBex object, is BravoBex running?")
                End If
            End If
            app_path = hs.GetAppPath()
        Catch ex As Exception
            LblMessage.Text = "Cannot connect to BravoBex: " & ex.Message
            ButMore.Enabled = False
            ButPrev.Enabled = False
            ButNext.Enabled = False
            ButCancelPending.Enabled = False
            Exit Sub
        End Try


        ' Rights check with argument 2. When it fails, every button is disabled and no table is
        ' built.
        If Not hs.WEBCheckUserRights(2) Then
            LblMessage.Text = "You do not have permission to access this page"
            ButNext.Enabled = False
            ButPrev.Enabled = False
            ButCancelPending.Enabled = False
            ButMore.Enabled = False
            Exit Sub
        End If

        ' Hidden by default; only a LoadItems call later in this request shows KeyTable again.
        KeyTable.Visible = False

        ' ButMore_Click or ButCancelPending_Click sets this during the install step. The next
        ' request uses the flag once, redraws the full list, and skips the normal step handling
        ' and refresh tags.
        If Session.Item("cancel_pending") = "updates_install" Then
            Session.Item("cancel_pending") = ""
            LoadItems("all")
            Exit Sub
        End If

        If Not Page.IsPostBack Then
            ' The status view is reached through the meta refresh tags. While DownLoading, as it
            ' stands before this request's LoadItems call, is True, the page reloads every 7
            ' seconds. Once it is False, DownLoadingNext allows one more reload after 5 seconds so
            ' the final state is drawn, and then polling stops.
            If Request.QueryString("page") = "download_status" Then
                If DownLoading = True Then
                    Response.Write("<META HTTP-EQUIV=""refresh"" content=""7;url=/updater/updater.aspx?page=download_status"">")
                Else
                    If DownLoadingNext = False Then
                        Response.Write("<META HTTP-EQUIV=""refresh"" content=""5;url=/updater/updater.aspx?page=download_status"">")
                        DownLoadingNext = True
                    End If
                End If
                ' Redraws the pending rows and the status message; its LoadItems call also
                ' recomputes DownLoading for the next poll.
                EnableDownloadStatusPage()
            Else
                ' On a fresh visit, all wizard state in Session is discarded and the timeout is
                ' raised to 60 minutes before the start step is shown.
                Session.Clear()
                Session.Timeout = 60
                Session.Item("page") = "start_page"
                PlaceHolder1.Visible = True
                Dim lbl As New Label
                lbl.Font.Name = "Verdana"
                lbl.Font.Size = FontUnit.Point(10)
                lbl.Font.Bold = True
                lbl.Text = "The BravoBex Updater will allow you to install software updates and new features.<br>Click 'Next' to get update information. This may take a short time to complete depending on your Internet connection."
                PlaceHolder1.Controls.Clear()
                PlaceHolder1.Controls.Add(lbl)
                ' Only Next is active on the start step; its click runs GetFiles.
                ButNext.Enabled = True
                ButPrev.Enabled = False
                ButMore.Enabled = False
                ButCancelPending.Enabled = False
            End If
        Else
            ' On postback, the stored step decides what is rebuilt before the button event handler
            ' runs.
            Select Case CStr(Session.Item("page"))
                Case "start_page"
                Case "get_files"
                    'this should not happen since MetaRefresh will send page after 10 seconds
                Case "updates_list"
                    ' The list step needs its table back so Next can read which boxes are ticked.
                    LoadItems("all")
                ' In the review and install steps, a tag sends the browser to the status view
                ' after 10 seconds, unless the Previous button caused this post. The button's name
                ' is in the form data only when it was clicked. LoadItems then rebuilds the table
                ' that Navigate_Page reads as PlaceHolder1.Controls(0).
                Case "updates_review"
                    If Request.Form(ButPrev.UniqueID) Is Nothing Then
                        Response.Write("<META HTTP-EQUIV=""refresh"" content=""10;url=/updater/updater.aspx?page=download_status"">")
                    End If
                    LoadItems("all")
                Case "updates_install"
                    ' Session timeout drops to 10 minutes once the downloads have been started.
                    Session.Timeout = 10
                    If Request.Form(ButPrev.UniqueID) Is Nothing Then
                        Response.Write("<META HTTP-EQUIV=""refresh"" content=""10;url=/updater/updater.aspx?page=download_status"">")
                    End If
                    LoadItems("all")
                ' For an unknown or expired step, the page reloads without a query after 10
                ' seconds, which restarts the wizard as a fresh visit.
                Case Else
                    Response.Write("<META HTTP-EQUIV=""refresh"" content=""10;url=/updater/updater.aspx"">")
            End Select

        End If

    End Sub
    ''' <summary>
    ''' Fetches the update list and its support files. It returns an empty string on success and an
    ''' error message otherwise, which ButNext_Click shows. The steps run in order and stop at the
    ''' first failure: the GetUpdatesFile check, loading the list, saving a copy as last_update.txt,
    ''' descriptions and icons, then notices.
    ''' </summary>
    Private Function GetFiles() As String
        Dim sfname As String

        GetFiles = ""

        Dim updatesfile_path As String
        Dim new_update As Boolean

        updatesfile_path = ""

        ' A non-empty result from GetUpdatesFile is treated as an error and returned unchanged,
        ' before any list is loaded.
        updatesfile_path = GetUpdatesFile(hs.GetAppPath)
        If updatesfile_path <> "" Then
            GetFiles = updatesfile_path
            Exit Function
        End If
        'added 8/10 to allow override file
        If My.Computer.FileSystem.FileExists(hs.GetAppPath & "\updater_override.txt") Then
            sfname = "\updater_override.txt"
        Else
            sfname = "\updater.txt"
        End If

        ' The chosen list is read with remote lines enabled, so '@' lines are fetched.
        ' last_update.txt is read into LastUpdatesFileLines before the copy below overwrites it,
        ' so that array holds the list saved by the previous successful pass.
        LoadUpdatesFile(hs.GetAppPath & sfname, UpdatesFileLines, True)
        LoadUpdatesFile(hs.GetAppPath & "\updates2\last_update.txt", LastUpdatesFileLines)

        'save this installer version
        Try
            ' The read-only attribute is cleared first so the overwriting copy can succeed. Any
            ' failure in this block is ignored and the run goes on.
            If My.Computer.FileSystem.FileExists(hs.GetAppPath & "\updates2\last_update.txt") Then
                File.SetAttributes(hs.GetAppPath & "\updates2\last_update.txt", FileAttributes.Normal)
            End If
            File.Copy(hs.GetAppPath & sfname, hs.GetAppPath & "\updates2\last_update.txt", True)
        Catch ex As Exception

        End Try

        If NeedNewDescriptions() Then
            updatesfile_path = GetFile(hs.GetAppPath, "descriptions.zip")
            If updatesfile_path <> "" Then
                hs.WriteLog("Updater", "Error accessing server, getting descriptions: " & FixMessage(updatesfile_path))
                GetFiles = "Error accessing server: " & FixMessage(updatesfile_path)
                Exit Function
            End If
            updatesfile_path = GetFile(hs.GetAppPath, "icons.zip")
            If updatesfile_path <> "" Then
                hs.WriteLog("Updater", "Error accessing server, getting icons: " & FixMessage(updatesfile_path))
                GetFiles = "Error accessing server: " & FixMessage(updatesfile_path)
                Exit Function
            End If
            updatesfile_path = UnZipFile(hs.GetAppPath & "\updates2\zips\descriptions.zip", hs.GetAppPath & "\html\updates2", False, True, "")
            If updatesfile_path <> "" Then
                hs.WriteLog("Updater", "Error unzipping descriptions file: " & FixMessage(updatesfile_path))
                GetFiles = "Error unzipping descriptions file: " & FixMessage(updatesfile_path)
                Exit Function
            End If
            updatesfile_path = UnZipFile(hs.GetAppPath & "\updates2\zips\icons.zip", hs.GetAppPath & "\html\updates2", False, True, "")
            If updatesfile_path <> "" Then
                hs.WriteLog("Updater", "Error unzipping icon file: " & FixMessage(updatesfile_path))
                GetFiles = "Error unzipping icon file: " & FixMessage(updatesfile_path)
                Exit Function
            End If
            ' Reached only when both archives were fetched and unpacked, so a failed run leaves
            ' the zips in place.
            File.Delete(hs.GetAppPath & "\updates2\zips\descriptions.zip")
            File.Delete(hs.GetAppPath & "\updates2\zips\icons.zip")
        End If


        ' Same fetch, unpack and delete sequence, this time for the notices archive.
        If NeedNewNotices() Then

            'just delete all old notices now, files will all be updated
            new_update = True
            updatesfile_path = GetFile(hs.GetAppPath, "notices.zip")
            If updatesfile_path <> "" Then
                hs.WriteLog("Updater", "Error accessing server, getting notices: " & FixMessage(updatesfile_path))
                GetFiles = "Error accessing server: " & FixMessage(updatesfile_path)
                Exit Function
            End If
            updatesfile_path = UnZipFile(hs.GetAppPath & "\updates2\zips\notices.zip", hs.GetAppPath & "\html\updates2", False, True, "")
            If updatesfile_path <> "" Then
                hs.WriteLog("Updater", "Error unzipping notices file: " & FixMessage(updatesfile_path))
                GetFiles = "Error unzipping notices file: " & FixMessage(updatesfile_path)
                Exit Function
            End If
            File.Delete(hs.GetAppPath & "\updates2\zips\notices.zip")

            ' Keeps the notices page that matches the link ButNext_Click builds for this edition.
            ' The standard edition and the second named edition both delete the two pro pages, the
            ' PRO100 case keeps noticesprohw.htm, and any other edition keeps noticespro.htm.
            ' Missing files and other errors are ignored.
            Try
                If hs.Edition().Trim().ToLower() = "standard" Then
                    File.Delete(hs.GetAppPath & "\html\updates2\notices\noticespro.htm")
                    File.Delete(hs.GetAppPath & "\html\updates2\notices\noticesprohw.htm")
                Else
                    If hs.Edition().Trim().ToLower() = "hometroller" Then
                        File.Delete(hs.GetAppPath & "\html\updates2\notices\noticespro.htm")
                        File.Delete(hs.GetAppPath & "\html\updates2\notices\noticesprohw.htm")
                    Else
                        If hs.PRO100 Then
                            File.Delete(hs.GetAppPath & "\html\updates2\notices\notices.htm")
                            File.Delete(hs.GetAppPath & "\html\updates2\notices\noticespro.htm")
                        Else
                            File.Delete(hs.GetAppPath & "\html\updates2\notices\notices.htm")
                            File.Delete(hs.GetAppPath & "\html\updates2\notices\noticesprohw.htm")
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

    End Function
    ''' <summary>
    ''' Each of these three returns GetPageHeader output for the Updater title. They differ only in
    ''' which one of the last three Boolean arguments is True.
    ''' </summary>
    Public Function GetHeadContent() As String
        Return hs.GetPageHeader("Updater", "", "", False, False, True, False, False)
    End Function
    Public Function GetBodyOnLoad() As String
        Return hs.GetPageHeader("Updater", "", "", False, False, False, False, True)
    End Function
    Public Function GetBodyContent() As String
        Return hs.GetPageHeader("Updater", "", "", False, False, False, True, False)
    End Function
    Private Enum LedgerColors
        vbledgerWhite = &HF9FEFF
        vbLedgerGreen = &HD0FFCC
        vbLedgerDarkerGreen = &HCBFAA9
        vbLedgerYellow = &HE1FAFF
        vbLedgerDarkerYellow = &HB3F1FF
        vbLedgerRed = &HE1E1FF
        vbLedgerDarkerRed = &HB9B9FF
        vbLedgerGrey = &HE0E0E0
        vbLedgerBeige = &HD9F2F7
        vbLedgerSoftWhite = &HF7F7F7
        vbLedgerPureWhite = &HFFFFFF
    End Enum
    ''' <summary>
    ''' Builds the package table into PlaceHolder1 from UpdatesFileLines. With display_type "all" it
    ''' draws one nine-column row per package this edition may use, plus section rows. With any
    ''' other value it draws only packages that are downloaded or pending download, in two columns,
    ''' and sets DownLoading True when any are still pending. Checkbox IDs join the line index and
    ''' name, so they stay the same across requests while UpdatesFileLines is unchanged.
    ''' </summary>
    Public Sub LoadItems(ByVal display_type As String)
        Dim i As Integer
        Dim sparts() As String
        Dim not_avail As Boolean
        Dim avail As Boolean

        Dim objItemTable As System.Web.UI.WebControls.Table = New System.Web.UI.WebControls.Table            'holds all rows
        Dim tr As New System.Web.UI.WebControls.TableRow

        Dim c_button As New System.Web.UI.WebControls.TableCell            'select to install?
        Dim c1 As New System.Web.UI.WebControls.TableCell            'installed?
        Dim c_icon_col As New System.Web.UI.WebControls.TableCell            'icon
        Dim c4_col As New System.Web.UI.WebControls.TableCell            'name and local notes
        Dim c5_col As New System.Web.UI.WebControls.TableCell            'type
        Dim c6_col As New System.Web.UI.WebControls.TableCell            'available version
        Dim c7_col As New System.Web.UI.WebControls.TableCell            'installed version
        Dim c8_col As New System.Web.UI.WebControls.TableCell            'cost
        Dim c9_col As New System.Web.UI.WebControls.TableCell            'provider

        Dim cb As New System.Web.UI.WebControls.CheckBox
        Dim hlink As New System.Web.UI.WebControls.HyperLink
        Dim hlink_buy As New System.Web.UI.WebControls.HyperLink
        Dim img_file As New System.Web.UI.WebControls.Image
        Dim installed_version As String = ""
        Dim version_available As String = ""
        Dim rowstyle As String = ""
        Dim version_type As String = ""
        Dim img_width As WebControls.Unit = New WebControls.Unit(32, UnitType.Pixel)
        Dim Background_Color As New Drawing.Color
        Dim lit As New Literal
        lit.Text = "&nbsp;&nbsp;"
        Dim upd_type_code As String = ""
        Dim productid As String = ""
        Dim release_notes_file As String = ""
        Dim hasCartURLFromServer As Boolean = False
        Cart_URL = ""

        ' UpdaterPrepForUpdates is called only when the list step is drawn in full, not for the
        ' review or install rebuilds.
        If Session("page") = "updates_list" And display_type = "all" Then
            hs.UpdaterPrepForUpdates()
        End If
        ' Pending and download-pending names are reloaded from disk on every call, so the rows
        ' reflect the current files.
        LoadPendingFile()
        LoadDownloadFile()

        ' Draws a title row, then a header row. Navigate_Page indexes cells by this column order:
        ' cell 0 holds the checkbox, cell 3 the name and cell 4 the type text.
        If display_type = "all" Then
            'headings

            Dim c1_type As New cell_sub_title
            tr = New System.Web.UI.WebControls.TableRow
            c1_type.ColumnSpan = 9
            c1_type.Text = "BravoBex Technologies Updates"
            c1_type.Font.Size = FontUnit.Point(12)
            tr.Cells.Add(c1_type)
            tr.CssClass = "updater_header"
            objItemTable.Rows.Add(tr)

            c_button.Text = "Install"
            c_button.ForeColor = Drawing.Color.Black
            c_button.Font.Name = "Verdana"
            c_button.Font.Bold = True
            c_button.Font.Size = FontUnit.Point(10)
            c_button.Width = System.Web.UI.WebControls.Unit.Percentage(5)
            c_button.HorizontalAlign = HorizontalAlign.Center
            c1.Text = "Installed"
            c1.ForeColor = Drawing.Color.Black
            c1.Font.Name = "Verdana"
            c1.Font.Bold = True
            c1.Font.Size = FontUnit.Point(10)


            c_icon_col.Text = "&nbsp;"

            Dim lab0 As New Label
            Dim lab0b As New Label
            lab0.Text = "Software Package Name<br>"
            lab0.Font.Name = "Verdana"
            lab0.Font.Size = FontUnit.Point(10)
            lab0.Font.Bold = True
            lab0b.Text = "(Click for Description)"
            lab0b.Font.Name = "Verdana"
            lab0b.Font.Size = FontUnit.Point(8)
            lab0b.Font.Italic = True
            c4_col.Controls.Add(lab0)
            c4_col.Controls.Add(lab0b)

            c5_col.Text = "Type"
            c5_col.ForeColor = Drawing.Color.Black
            c5_col.Font.Name = "Verdana"
            c5_col.Font.Bold = True
            c5_col.Font.Size = FontUnit.Point(10)

            c6_col.Text = "Version"
            c6_col.ForeColor = Drawing.Color.Black
            c6_col.Font.Name = "Verdana"
            c6_col.Font.Bold = True
            c6_col.Font.Size = FontUnit.Point(10)

            c7_col.Text = "Installed Version"
            c7_col.ForeColor = Drawing.Color.Black
            c7_col.Font.Name = "Verdana"
            c7_col.Font.Bold = True
            c7_col.Font.Size = FontUnit.Point(10)
            c8_col.Text = "Cost"
            c8_col.ForeColor = Drawing.Color.Black
            c8_col.Font.Name = "Verdana"
            c8_col.Font.Bold = True
            c8_col.Font.Size = FontUnit.Point(10)
            c9_col.Text = "Provider"
            c9_col.ForeColor = Drawing.Color.Black
            c9_col.Font.Name = "Verdana"
            c9_col.Font.Bold = True
            c9_col.Font.Size = FontUnit.Point(10)
            tr = New System.Web.UI.WebControls.TableRow
            tr.Cells.Add(c_button)
            tr.Cells.Add(c1)
            tr.Cells.Add(c_icon_col)
            tr.Cells.Add(c4_col)
            tr.Cells.Add(c5_col)
            tr.Cells.Add(c6_col)
            tr.Cells.Add(c7_col)
            tr.Cells.Add(c8_col)
            tr.Cells.Add(c9_col)
            objItemTable.CellPadding = 3
            objItemTable.CellSpacing = 0

            objItemTable.BackColor = Drawing.Color.Beige
            objItemTable.GridLines = GridLines.Horizontal
            objItemTable.BackColor = Drawing.Color.Beige
            objItemTable.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            objItemTable.BorderColor = Drawing.Color.LightSlateGray

            objItemTable.Rows.Add(tr)
        Else

            ' In the status view, a title row spanning two columns is followed by a Status and
            ' Update header row.
            Dim c1_type As New cell_sub_title
            tr = New System.Web.UI.WebControls.TableRow
            c1_type.ColumnSpan = 2
            c1_type.Text = "Update Download Status"
            tr.Cells.Add(c1_type)
            tr.CssClass = "updater_header"
            objItemTable.Rows.Add(tr)

            c_button.Text = "Status"
            c_button.ForeColor = Drawing.Color.Black
            c_button.Font.Name = "Verdana"
            c_button.Font.Bold = True
            c_button.Font.Size = FontUnit.Point(10)
            c_button.HorizontalAlign = HorizontalAlign.Center
            c1.Text = "Update"
            c1.ForeColor = Drawing.Color.Black
            c1.Font.Name = "Verdana"
            c1.Font.Bold = True
            c1.Font.Size = FontUnit.Point(10)
            c1.HorizontalAlign = HorizontalAlign.Center

            tr = New System.Web.UI.WebControls.TableRow
            tr.Cells.Add(c_button)
            tr.Cells.Add(c1)
            objItemTable.CellPadding = 3
            objItemTable.CellSpacing = 0

            objItemTable.BackColor = Drawing.Color.Beige
            objItemTable.GridLines = GridLines.Horizontal
            objItemTable.BackColor = Drawing.Color.Beige
            objItemTable.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            objItemTable.BorderColor = Drawing.Color.LightSlateGray

            objItemTable.Rows.Add(tr)
        End If

        ' Cleared before the scan. Only a download-pending row in the status view sets it True
        ' again.
        DownLoading = False

        ' Indexes 0 and 1 are never listed. The last slot is always empty because of how
        ' LoadUpdatesFile sizes the array, and the empty check skips it.
        For i = 2 To UBound(UpdatesFileLines) Step 1
            If UpdatesFileLines(i) <> "" Then
                sparts = Split(UpdatesFileLines(i), ",")
                ' A package line needs at least ten comma fields, index 0 to 9. A shorter
                ' non-section line is swapped for a placeholder with type code 999, which falls to
                ' the Unknown case. Its mask &hFF passes every edition test, so the row is shown
                ' greyed and disabled.
                If UBound(sparts) < 9 And Not UpdatesFileLines(i).TrimStart.StartsWith("%") Then
                    not_avail = True
                    sparts = Split("Plug-in information is not formatted correctly,,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,incorrectformat.htm", ",")
                Else
                    not_avail = False
                End If

                ' These are declared without initialisers inside the loop, so as Visual Basic
                ' block locals they keep their values between iterations. section_heading flips
                ' after each package row, so the even and odd row classes alternate.
                Dim install_pending As Boolean
                Dim section_heading As Boolean
                Dim section_heading_type As String

                ' Lines starting with % are section headings and are drawn only in the full list.
                ' A plain heading shows the text after %, while a heading written as %<HS
                ' key=value;...>text carries settings before the >.
                If UpdatesFileLines(i).Trim.StartsWith("%") And display_type = "all" Then
                    'section, find out what section
                    Dim c1_type As New cell_sub_title
                    tr = New System.Web.UI.WebControls.TableRow
                    c1_type.ColumnSpan = 9
                    c1_type.Font.Size = FontUnit.Point(12)
                    c1_type.Text = HttpUtility.HtmlEncode(Mid(UpdatesFileLines(i).Trim, 2))
                    tr.CssClass = "updater_header"

                    section_heading_type = "STD"

                    ' For %<HS type=subcat>Lighting, the > is at position 17, so Mid from position
                    ' 6 for 11 characters gives type=subcat, and the visible text is Lighting.
                    ' TYPE=SUBCAT draws a smaller subcategory row. TYPE=CARTURL and any other
                    ' setting leave section_heading_type empty, so no row is added.
                    If Mid(UpdatesFileLines(i).TrimStart.ToUpper, 2, 4) = "<HS " And InStr(UpdatesFileLines(i), ">") > 0 Then
                        section_heading_type = ""
                        Dim section_val As String
                        section_val = Mid(UpdatesFileLines(i).Trim, 6, InStr(UpdatesFileLines(i).Trim, ">") - 6)
                        c1_type.Text = "&nbsp;" & HttpUtility.HtmlEncode(Mid(UpdatesFileLines(i).Trim, InStr(UpdatesFileLines(i).Trim, ">") + 1))
                        If section_val.Trim <> "" Then
                            Dim lparts() As String
                            Dim lp As String
                            lparts = section_val.Split(";")
                            For Each lp In lparts
                                If InStr(lp, "=") Then
                                    Dim lparts1() As String = lp.Trim.Split("=")
                                    Select Case lparts1(0).Trim.ToUpper
                                        Case "TYPE"
                                            Select Case lparts1(1).Trim.ToUpper
                                                Case "SUBCAT"
                                                    tr.CssClass = "updater_subcat"
                                                    c1_type.Font.Size = FontUnit.Point(10)
                                                    section_heading_type = "SUBCAT"
                                                Case "CARTURL"
                                                    ' The cart URL template is the text after ">". It
                                                    ' applies to every row after this line in the file,
                                                    ' and a later CARTURL line replaces it. Cart_URL
                                                    ' starts empty on each LoadItems call, so rows above
                                                    ' this line get no cart link.
                                                    Cart_URL = Mid(UpdatesFileLines(i).Trim, InStr(UpdatesFileLines(i).Trim, ">") + 1)
                                                    section_heading_type = ""

                                                    ' <SKUA> marks a template used with any product id,
                                                    ' and hasCartURLFromServer True later demands a
                                                    ' numeric id. Both tokens become <SKU> for the
                                                    ' per-row replace. A template with neither token is
                                                    ' treated like a <SKUN> one.
                                                    If Cart_URL.Contains("<SKUA>") Then
                                                        hasCartURLFromServer = False
                                                        Cart_URL = Replace(Cart_URL, "<SKUA>", "<SKU>")

                                                    Else
                                                        hasCartURLFromServer = True
                                                        Cart_URL = Replace(Cart_URL, "<SKUN>", "<SKU>")
                                                    End If
                                            End Select


                                    End Select
                                End If
                            Next

                        End If

                    End If

                    If section_heading_type <> "" Then
                        tr.Cells.Add(c1_type)
                        objItemTable.Rows.Add(tr)
                    End If

                Else
                    ' Package lines only; section lines in the status view fall through and draw
                    ' nothing.
                    If Not UpdatesFileLines(i).Trim.StartsWith("%") Then
                        If display_type = "all" Then
                            avail = False

                            ' Field 4 is an edition bit mask read with Val, so &h hex values work.
                            ' Standard tests bit 1, the second named edition bit 8, PRO100 bit 4,
                            ' and everything else bit 2. For example, &h0A gives 10, which has
                            ' bits 2 and 8 set, so standard and PRO100 do not see the package.
                            Dim sku_num As Integer
                            Try
                                sku_num = Val(sparts(4).Trim)
                            Catch ex As Exception
                            End Try


                            If hs.Edition().Trim().ToLower() = "standard" Then
                                If (sku_num And 1) = 1 Then
                                    avail = True
                                End If
                            Else
                                If hs.Edition().Trim().ToLower() = "hometroller" Then
                                    If (sku_num And 8) = 8 Then
                                        avail = True
                                    End If
                                Else
                                    If hs.PRO100() Then
                                        If (sku_num And 4) = 4 Then
                                            avail = True
                                        End If
                                    Else
                                        If (sku_num And 2) = 2 Then
                                            avail = True
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf IsPending(sparts(0).Trim) Or IsDownloadPending(sparts(0).Trim) Then
                            avail = False
                            c1 = New System.Web.UI.WebControls.TableCell
                            c1.Font.Name = "Verdana"
                            c1.Font.Size = FontUnit.Point(10)
                            c1.HorizontalAlign = HorizontalAlign.Center
                            If IsPending(sparts(0).Trim) Then
                                c1.Text = "Downloaded Successfully"
                            Else
                                c1.Text = "Download Pending"
                                DownLoading = True
                            End If

                            c4_col = New System.Web.UI.WebControls.TableCell
                            c4_col.Font.Name = "Verdana"
                            c4_col.Font.Size = FontUnit.Point(10)
                            c4_col.HorizontalAlign = HorizontalAlign.Center
                            c4_col.Text = HttpUtility.HtmlEncode(sparts(0).Trim)
                            tr = New System.Web.UI.WebControls.TableRow
                            tr.Cells.Add(c1)
                            tr.Cells.Add(c4_col)

                            objItemTable.Rows.Add(tr)

                        End If
                    End If

                    ' avail becomes True only in the full list, so this nine-column row is never
                    ' built for the status view.
                    If avail Then
                        'format and output data here

                        Try
                            ' Optional trailing fields: field 15 is the product id for the cart
                            ' link, and field 16 is a release notes address, kept only when it
                            ' starts with http:.
                            productid = ""
                            If UBound(sparts) >= 15 Then
                                productid = sparts(15).Trim
                            Else
                                productid = ""
                            End If
                        Catch ex2 As Exception
                            productid = ""
                        End Try
                        Try
                            release_notes_file = ""
                            If UBound(sparts) >= 16 Then
                                release_notes_file = sparts(16).Trim
                                If Not release_notes_file.ToLower.StartsWith("http:") Then
                                    release_notes_file = ""
                                End If
                            Else
                                release_notes_file = ""
                            End If
                        Catch ex2 As Exception
                            release_notes_file = ""
                        End Try
                        ' Field 3 is shown under Version and compared with the version found on
                        ' this machine, which is shown under Installed Version. Type codes 3 and 5
                        ' look that version up by package name. All others read the version of the
                        ' file at app_path plus field 1.
                        installed_version = sparts(3)
                        upd_type_code = sparts(9).Trim
                        If upd_type_code = "5" Or upd_type_code = "3" Then
                            version_available = GetScriptsVersion(hs.GetAppPath, sparts(0).Trim)
                        Else
                            version_available = GetFileVersion(app_path & "\" & sparts(1).Trim)
                        End If

                        'get version type for sorting
                        Select Case sparts(9).Trim
                            Case 1
                                version_type = "EXE"
                                rowstyle = IIf(section_heading, "tablerowUhsteven", "tablerowUhstodd")
                            Case 2
                                version_type = "Installer"
                                rowstyle = IIf(section_heading, "tablerowUhsteven", "tablerowUhstodd")
                            Case 3
                                version_type = "Script"
                                rowstyle = IIf(section_heading, "tablerowUscripteven", "tablerowUscriptodd")
                            Case 4
                                version_type = "Plug-in"
                                rowstyle = IIf(section_heading, "tablerowUplugineven", "tablerowUpluginodd")
                            Case 5
                                version_type = "Other"
                                rowstyle = IIf(section_heading, "tablerowUothereven", "tablerowUotherodd")
                            Case Else
                                version_type = "Unknown"
                                not_avail = True
                                rowstyle = IIf(section_heading, "tableroweven", "tablerowodd")
                        End Select
                        section_heading = Not section_heading

                        ' The ID joins the line index and package name with |, for example
                        ' 12|Name, and Navigate_Page splits it to get the name back. A package
                        ' already queued for download starts ticked.
                        cb = New System.Web.UI.WebControls.CheckBox
                        If IsDownloadPending(sparts(0).Trim) Then
                            cb.Checked = True
                        End If
                        cb.ID = i.ToString & "|" & sparts(0).Trim

                        c_button = New System.Web.UI.WebControls.TableCell
                        c_button.Font.Name = "Verdana"
                        c_button.Font.Size = FontUnit.Point(10)
                        c_button.HorizontalAlign = HorizontalAlign.Center
                        c_button.CssClass = rowstyle
                        c_button.Controls.Add(cb)

                        c1 = New System.Web.UI.WebControls.TableCell
                        c1.HorizontalAlign = HorizontalAlign.Center
                        c1.Font.Name = "Verdana"
                        c1.Font.Size = FontUnit.Point(10)
                        c1.CssClass = rowstyle
                        ' Yes when both version strings are equal, Newer when OlderVersion(field
                        ' 3, local version) is True, and blank when no local version was found;
                        ' otherwise No. The greyed states further down can replace this text.
                        If installed_version = version_available Then
                            c1.Text = "Yes"
                        Else
                            If OlderVersion(installed_version, version_available) Then
                                c1.Text = "Newer"
                            Else
                                If Len(version_available.Trim) = 0 Then
                                    c1.Text = ""
                                Else
                                    c1.Text = "No"
                                End If
                            End If
                        End If
                        If IsPending(sparts(0).Trim) Then
                            install_pending = True
                        Else
                            install_pending = False
                        End If


                        c_icon_col = New System.Web.UI.WebControls.TableCell
                        c_icon_col.CssClass = rowstyle

                        img_file = New System.Web.UI.WebControls.Image
                        ' Icon from field 13: an http: address is used as it is, and a bare name
                        ' is used only if that file exists under html/updates2/icons. Anything
                        ' else falls back to blank.gif.
                        If UBound(sparts) < 13 Then
                            img_file.ImageUrl = "/updates2/icons/blank.gif"
                        Else
                            If sparts(13).Trim.Length > 0 Then
                                If sparts(13).Trim.ToLower.StartsWith("http:") Then
                                    img_file.ImageUrl = sparts(13).Trim
                                ElseIf My.Computer.FileSystem.FileExists(app_path & "/html/updates2/icons/" & sparts(13).Trim) Then
                                    img_file.ImageUrl = "/updates2/icons/" & sparts(13).Trim
                                Else
                                    img_file.ImageUrl = "/updates2/icons/blank.gif"
                                End If
                            Else
                                img_file.ImageUrl = "/updates2/icons/blank.gif"
                            End If
                        End If

                        If img_file.ImageUrl <> "" Then
                            img_width = New System.Web.UI.WebControls.Unit(32, UnitType.Pixel)
                            img_file.Height = img_width
                            img_file.Width = img_width
                            img_width = New System.Web.UI.WebControls.Unit(0, UnitType.Pixel)
                            img_file.BorderWidth = img_width
                            img_file.CssClass = rowstyle
                            img_file.AlternateText = sparts(0).Trim
                        End If
                        c_icon_col.HorizontalAlign = HorizontalAlign.Left
                        c_icon_col.Width = 40
                        c_icon_col.Controls.Add(img_file)

                        c4_col = New System.Web.UI.WebControls.TableCell
                        hlink = New HyperLink
                        c4_col.Font.Bold = True
                        c4_col.Font.Name = "Verdana"
                        c4_col.Font.Size = FontUnit.Point(11)
                        c4_col.CssClass = rowstyle
                        c4_col.HorizontalAlign = HorizontalAlign.Left
                        Dim stnotes As String = ""
                        ' Name cell: the encoded name, then an optional Release Info link from
                        ' field 14. The field is JavaScript-encoded for the quoted window.open
                        ' argument and then attribute-encoded, because the browser decodes the
                        ' HTML attribute before the script runs. An http: value opens directly;
                        ' any other value is taken as a page under /updates2/descriptions/.
                        c4_col.Text = HttpUtility.HtmlEncode(sparts(0).Trim)
                        If UBound(sparts) >= 14 Then
                            If sparts(14).Trim.ToLower.StartsWith("http:") Then
                                stnotes = "<style=""font-size:8pt;""><a onClick=""window.open('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sparts(14).Trim)) & "', '_blank', 'width=550,height=400,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');"" href=""javascript://"">Release Info</a>"
                            Else
                                stnotes = "<style=""font-size:8pt;""><a onClick=""window.open('/updates2/descriptions/" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sparts(14).Trim)) & "', '_blank', 'width=550,height=400,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');"" href=""javascript://"">Release Info</a>"
                            End If
                        End If
                        ' With a release notes address, the Release Info text, if any, and a Learn
                        ' More link are both appended. Otherwise only a Release Info link is
                        ' appended, when one was built.
                        If release_notes_file.Length > 2 Then
                            c4_col.Text = c4_col.Text & "<br>"
                            c4_col.Text = c4_col.Text & stnotes
                            c4_col.Text = c4_col.Text & "<style=""font-size:8pt;"">&nbsp;|&nbsp;<a href=""" & HttpUtility.HtmlAttributeEncode(release_notes_file) & """ target=""_blank"">Learn More</a></font>"
                        ElseIf stnotes.Length > 5 Then
                            c4_col.Text = c4_col.Text & "<br>"
                            c4_col.Text = c4_col.Text & stnotes
                        End If

                        c5_col = New System.Web.UI.WebControls.TableCell
                        c5_col.Font.Name = "Verdana"
                        c5_col.Font.Size = FontUnit.Point(10)
                        c5_col.CssClass = rowstyle
                        c5_col.Text = version_type
                        'prevent wrapping
                        c5_col.Wrap = False

                        c6_col = New System.Web.UI.WebControls.TableCell
                        c6_col.Font.Name = "Verdana"
                        c6_col.Font.Size = FontUnit.Point(10)
                        c6_col.CssClass = rowstyle
                        c6_col.Text = HttpUtility.HtmlEncode(installed_version)
                        c7_col = New System.Web.UI.WebControls.TableCell
                        c7_col.Font.Name = "Verdana"
                        c7_col.Font.Size = FontUnit.Point(10)
                        c7_col.CssClass = rowstyle
                        c7_col.Text = version_available

                        c8_col = New System.Web.UI.WebControls.TableCell
                        c8_col.Font.Name = "Verdana"
                        c8_col.Font.Size = FontUnit.Point(10)
                        c8_col.CssClass = rowstyle
                        ' Standard and the second named edition always show field 10. Other
                        ' editions show it only when Val(field 5) is above 1, so 2 shows the cost
                        ' and 1 shows Included. A line without field 10 shows Unknown.
                        If UBound(sparts) >= 10 Then
                            If hs.Edition().Trim().ToLower() = "standard" Or hs.Edition().Trim().ToLower() = "hometroller" Then
                                c8_col.Text = HttpUtility.HtmlEncode(sparts(10).Trim())
                            Else

                                If Val(sparts(5).Trim) > 1 Then
                                    c8_col.Text = HttpUtility.HtmlEncode(sparts(10).Trim())
                                Else
                                    c8_col.Text = "Included"
                                End If
                            End If
                        Else
                            c8_col.Text = "Unknown"
                        End If


                        ' A cart link is added only to priced rows with a product id longer than
                        ' two characters, below a CARTURL heading. A <SKUN> template also needs a
                        ' numeric id, and in both cases the result must be an absolute http or
                        ' https address. For example, a template ending id=<SKUN> with id 1234
                        ' gets a link ending id=1234, while id AB12 gets none.
                        If c8_col.Text <> "Included" And productid.Length > 2 And Cart_URL <> "" Then
                            Dim cart_href As String = Cart_URL.Replace("<SKU>", productid)
                            If hasCartURLFromServer Then
                                If IsNumeric(productid.Trim) AndAlso IsWebUrl(cart_href) Then
                                    c8_col.Text = c8_col.Text & "<br><a href=""" & HttpUtility.HtmlAttributeEncode(cart_href) & """ target=""BravoBexStore""><img src=""/updates2/icons/a2c.gif"" width=""70"" height=""13"" border=""0""></a>"
                                End If
                            ElseIf IsWebUrl(cart_href) Then
                                c8_col.Text = c8_col.Text & "<br><a href=""" & HttpUtility.HtmlAttributeEncode(cart_href) & """ target=""BravoBexStore""><img src=""/updates2/icons/a2c.gif"" width=""70"" height=""13"" border=""0""></a>"
                            End If


                        End If

                        c9_col = New System.Web.UI.WebControls.TableCell
                        c9_col.Font.Name = "Verdana"
                        c9_col.Font.Size = FontUnit.Point(10)
                        c9_col.CssClass = rowstyle

                        ' The provider comes from field 11, with Unknown when the line is too
                        ' short.
                        If UBound(sparts) >= 11 Then
                            c9_col.Text = HttpUtility.HtmlEncode(sparts(11).Trim())
                        Else
                            c9_col.Text = "Unknown"
                        End If

                        ' Greying order: not available first, then pending restart, then download
                        ' pending. Each state disables the checkbox, so the package cannot be
                        ' chosen again.
                        If not_avail Then
                            c1.Text = "Not Available"
                            c1.ForeColor = Drawing.Color.Gray
                            cb.Enabled = False
                            c1.Font.Italic = True
                            c_icon_col.ForeColor = Drawing.Color.Gray
                            c4_col.Font.Italic = True
                            c4_col.ForeColor = Drawing.Color.Gray
                            c5_col.Font.Italic = True
                            c5_col.ForeColor = Drawing.Color.Gray
                            c6_col.Font.Italic = True
                            c6_col.ForeColor = Drawing.Color.Gray
                            c7_col.Font.Italic = True
                            c7_col.ForeColor = Drawing.Color.Gray
                            c8_col.Font.Italic = True
                            c8_col.ForeColor = Drawing.Color.Gray
                            c9_col.Font.Italic = True
                            c9_col.ForeColor = Drawing.Color.Gray
                        ElseIf install_pending Then
                            c1.Text = "Pending Restart"
                            c1.ForeColor = Drawing.Color.Gray
                            cb.Enabled = False
                            c1.Font.Italic = True
                            c_icon_col.ForeColor = Drawing.Color.Gray
                            c4_col.Font.Italic = True
                            c4_col.ForeColor = Drawing.Color.Gray
                            c5_col.Font.Italic = True
                            c5_col.ForeColor = Drawing.Color.Gray
                            c6_col.Font.Italic = True
                            c6_col.ForeColor = Drawing.Color.Gray
                            c7_col.Font.Italic = True
                            c7_col.ForeColor = Drawing.Color.Gray
                            c8_col.Font.Italic = True
                            c8_col.ForeColor = Drawing.Color.Gray
                            c9_col.Font.Italic = True
                            c9_col.ForeColor = Drawing.Color.Gray

                        ElseIf IsDownloadPending(sparts(0).Trim) Then
                            c1.Text = "Download Pending"
                            c1.ForeColor = Drawing.Color.Gray
                            cb.Enabled = False
                            c1.Font.Italic = True
                            c_icon_col.ForeColor = Drawing.Color.Gray
                            c4_col.Font.Italic = True
                            c4_col.ForeColor = Drawing.Color.Gray
                            c5_col.Font.Italic = True
                            c5_col.ForeColor = Drawing.Color.Gray
                            c6_col.Font.Italic = True
                            c6_col.ForeColor = Drawing.Color.Gray
                            c7_col.Font.Italic = True
                            c7_col.ForeColor = Drawing.Color.Gray
                            c8_col.Font.Italic = True
                            c8_col.ForeColor = Drawing.Color.Gray
                            c9_col.Font.Italic = True
                            c9_col.ForeColor = Drawing.Color.Gray
                        End If

                        tr = New System.Web.UI.WebControls.TableRow
                        tr.Cells.Add(c_button)
                        tr.Cells.Add(c1)
                        tr.Cells.Add(c_icon_col)
                        tr.Cells.Add(c4_col)
                        tr.Cells.Add(c5_col)
                        tr.Cells.Add(c6_col)
                        tr.Cells.Add(c7_col)
                        tr.Cells.Add(c8_col)
                        tr.Cells.Add(c9_col)

                        objItemTable.Rows.Add(tr)
                    End If

                End If
            End If
        Next i
        ' The finished table replaces whatever PlaceHolder1 held, and Navigate_Page relies on it
        ' being Controls(0).
        PlaceHolder1.Controls.Clear()
        PlaceHolder1.Controls.Add(objItemTable)
        ButNext.Enabled = True
        KeyTable.Visible = True
        LabelHelp.Text = "Select the updates you wish to install, then click <i>Next</i>"
    End Sub
    ''' <summary>
    ''' True only for absolute URIs with the http or https scheme, so no other scheme reaches a cart
    ''' href.
    ''' </summary>
    Private Shared Function IsWebUrl(ByVal url As String) As Boolean
        Dim u As Uri = Nothing
        Return Uri.TryCreate(url, UriKind.Absolute, u) AndAlso (u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps)
    End Function
    ''' <summary>
    ''' Draws the status view. It renders the pending rows, which recomputes DownLoading, then picks
    ''' a message from DownLoading and the ScriptOther and SomethingElse flags set during review.
    ''' Only Script/Other packages means they install now, only other types means a restart, and any
    ''' other mix, including neither flag, gives the combined message.
    ''' </summary>
    Private Sub EnableDownloadStatusPage()

        PlaceHolder2.Visible = False

        ' Must run before the DownLoading checks below, because LoadItems clears and sets that
        ' flag.
        LoadItems("pending")
        PlaceHolder1.Visible = True
        ButMore.Enabled = True
        ButPrev.Enabled = False
        ButNext.Enabled = False
        ButCancelPending.Enabled = True
        KeyTable.Visible = False
        LabelHelp.Text = ""

        LblMessage.Visible = True

        If DownLoading = True Then
            LblMessage.ForeColor = Drawing.Color.Black
            If SomethingElse And Not ScriptOther Then
                LblMessage.Text = "This page will automatically update.<br>After the downloading completes, you must restart BravoBex to complete the install."
            Else
                If ScriptOther And Not SomethingElse Then
                    LblMessage.Text = "This page will automatically update.<br>After the downloading completes, your packages will be installed."
                Else
                    LblMessage.Text = "This page will automatically update.<br>After the downloading completes, your 'SCRIPT' and 'OTHER' packages will be installed.<br>You must restart BravoBex to complete the installation of the remaining packages."
                End If
            End If
        Else
            LblMessage.ForeColor = Drawing.Color.Blue
            If SomethingElse And Not ScriptOther Then
                LblMessage.Text = "Downloading complete.  You must restart BravoBex to complete the install.<br><br><a href=""/"">Home</a>"
            Else
                If ScriptOther And Not SomethingElse Then
                    LblMessage.Text = "Downloading complete - your packages are being installed.<br>Check for any installation prompts that may be displayed.<br><br><a href=""/"">Home</a>"
                Else
                    LblMessage.Text = "Downloading complete - 'SCRIPT' and 'OTHER' packages are being installed.<br>You must restart BravoBex to complete the installation of the remaining packages.<br>Check for any installation prompts that may be displayed.<br><br><a href=""/"">Home</a>"

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' On the start step, Next runs GetFiles and stays on the page, adding a notices link. Later
    ''' steps move forward through Navigate_Page. The install step navigates to itself, which queues
    ''' any ticked packages that are not already queued.
    ''' </summary>
    Private Sub ButNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButNext.Click
        Dim ret_val As String = ""

        Dim hlink As HyperLink

        Select Case CStr(Session.Item("page"))
            Case "start_page"

                ret_val = GetFiles()
                ' On failure, Next stays disabled, so the wizard cannot go on from this page.
                If ret_val <> "" Then
                    LblMessage.Text = "Error accessing server: " & FixMessage(ret_val)
                    ButNext.Enabled = False
                    Exit Sub
                Else

                    LblMessage.Text = "Update information downloaded successfully, click Next to view available updates"

                    PlaceHolder2.Visible = True

                    hlink = New HyperLink
                    ' The link text depends on NeedNewNotices, and the target is the edition's
                    ' notices page, one GetFiles leaves in place.
                    If NeedNewNotices() Then
                        hlink.Text = "<br><br>New Update Notices are available"
                    Else
                        hlink.Text = "<br><br>Update Notices"
                    End If


                    If hs.Edition().Trim().ToLower() = "standard" Then
                        hlink.NavigateUrl = "/updates2/notices/notices.htm"
                    Else
                        If hs.Edition().Trim().ToLower() = "hometroller" Then
                            hlink.NavigateUrl = "/updates2/notices/noticeshometroller.htm"
                        Else
                            If hs.PRO100 Then
                                hlink.NavigateUrl = "/updates2/notices/noticesprohw.htm"
                            Else
                                hlink.NavigateUrl = "/updates2/notices/noticespro.htm"
                            End If
                        End If
                    End If
                    hlink.Target = "_blank"
                    hlink.Font.Name = "Verdana"
                    hlink.Font.Size = FontUnit.Point(12)
                    PlaceHolder2.Controls.Clear()
                    PlaceHolder2.Controls.Add(hlink)


                    ' The next Next click takes the get_files case and opens the list.
                    Session.Item("page") = "get_files"
                End If

            Case "get_files"
                Navigate_Page("get_files", "updates_list")
            Case "updates_list"
                Navigate_Page("updates_list", "updates_review")
            Case "updates_review"
                Navigate_Page("updates_review", "updates_install")
            Case "updates_install"
                Navigate_Page("updates_install", "updates_install")
        End Select
    End Sub
    ''' <summary>
    ''' Switches to Page_Next and draws it; Page_Previous is not read. The updates_list step
    ''' rebuilds the table, updates_review lists the rows ticked in the table Page_Load rebuilt, and
    ''' updates_install queues their update lines and starts the downloads.
    ''' </summary>
    Private Sub Navigate_Page(ByVal Page_Previous As String, ByVal Page_Next As String)
        Dim cb As CheckBox
        Dim check_found As Boolean, i As Integer, type As String = ""
        Dim ObjectsTable As Table
        Dim ObjectTitle As Label
        Dim c As TableCell
        Dim r As TableRow
        Dim ObjectTitle2 As Label
        Dim lab As WebControls.Label
        Dim sparts() As String
        Dim pending_line As String
        Dim productid As String
        Dim j As Integer
        Dim ex As Exception
        Dim ex2 As Exception
        Dim ex3 As Exception
        Dim ex4 As Exception

        Select Case Page_Next
            Case "updates_list"
                PlaceHolder1.Visible = True
                PlaceHolder2.Visible = False
                ' The list step hides the message and notices area, and shows the table and key.
                LblMessage.Visible = False
                KeyTable.Visible = True
                Session.Item("page") = "updates_list"
                ButNext.Enabled = True
                ButPrev.Enabled = False
                ButCancelPending.Enabled = True
                ButMore.Enabled = False
                LoadItems("all")
            Case "updates_review"
                Session.Item("page") = "updates_review"
                ' Both flags are reset and then set from the ticked rows. EnableDownloadStatusPage
                ' reads them later to choose its message.
                ScriptOther = False
                SomethingElse = False
                ObjectTitle = New Label
                ObjectTitle.Font.Name = "Verdana"
                ObjectTitle.Font.Size = FontUnit.Point(10)
                PlaceHolder2.Controls.Clear()
                PlaceHolder2.Controls.Add(ObjectTitle)
                ObjectsTable = PlaceHolder1.Controls(0)
                ' Row 0 is the title row. Rows with no control in cell 0, such as the column
                ' header and section rows, throw on Controls(0), and the outer Try skips them.
                For i = 1 To ObjectsTable.Rows.Count - 1
                    Try
                        r = ObjectsTable.Rows(i)
                        c = r.Cells(0)

                        If Not c.Controls(0) Is Nothing Then
                            cb = c.Controls(0)
                            If cb.Checked Then

                                c = r.Cells(3)
                                ' Cell 4 holds the type label: Script and Other rows set
                                ' ScriptOther, and every other type sets SomethingElse.
                                type = r.Cells(4).Text.Trim.ToLower

                                If type = "script" Or type = "other" Then
                                    ScriptOther = True
                                Else
                                    SomethingElse = True
                                End If

                                lab = New Label
                                Try
                                    ' The name is the part after | in the checkbox ID, so 12|Name
                                    ' gives Name. If that is empty, the name cell text up to its
                                    ' first < is used instead.
                                    If cb.ID.Trim.Length > 2 Then
                                        lab.Text = HttpUtility.HtmlEncode(Split(cb.ID, "|")(1).Trim) & "<br>"
                                    End If
                                    If lab.Text.Trim = "" Then
                                        lab.Text = Mid(c.Text, 1, c.Text.IndexOf("<")) & "<br>"
                                    End If
                                Catch ex3
                                End Try

                                If lab.Text = "" Then lab.Text = c.Text
                                PlaceHolder2.Controls.Add(lab)
                                check_found = True
                            End If
                        End If
                    Catch ex4
                    End Try
                Next

                ' With nothing ticked, Next is disabled, so the user can only go back with
                ' Previous.
                If check_found Then
                    ObjectTitle.Font.Bold = True
                    ObjectTitle.ForeColor = Drawing.Color.Black
                    ObjectTitle.Text = "The following updates will be installed:<br><br>"
                    ButNext.Enabled = True
                Else
                    ObjectTitle.Font.Bold = True
                    ObjectTitle.ForeColor = Drawing.Color.Red
                    ObjectTitle.Text = "No updates were selected, please click the Previous button and check the updates you would like to install.<br><br>"
                    ButNext.Enabled = False
                End If
                'load page
                KeyTable.Visible = False
                PlaceHolder1.Visible = False
                PlaceHolder2.Visible = True
                ButMore.Enabled = True
                ButPrev.Enabled = True
                ButCancelPending.Enabled = True
                LblMessage.Visible = False
                LabelHelp.Text = "Click <i>Next</i> to start the download of the updates."

            Case "updates_install"

                Session.Item("page") = "updates_install"
                'update pending file
                'go through UPDATES array looking for corresponding line
                'must save array values, so we can use them, later after update
                'here, we determine which packages were selected for install or upgrade
                'mark them as pending, then copy the UPDATES array line into the
                'pending file, for use on the updates page

                KeyTable.Visible = False

                ' For each ticked row, the package name is recovered as in review; the fallback
                ' HTML-decodes the name cell up to its first <. The first update line whose field
                ' 0 equals that name is then appended, unless the name is already in
                ' DownloadPending.txt. Each added line starts with a line break.
                ObjectsTable = PlaceHolder1.Controls(0)
                pending_line = ""
                For i = 1 To ObjectsTable.Rows.Count - 1
                    ObjectTitle2 = New Label
                    productid = ""
                    Try
                        cb = ObjectsTable.Rows(i).Cells(0).Controls(0)
                        If cb.Checked Then
                            If cb.ID.Trim.Length > 2 Then
                                productid = Split(cb.ID, "|")(1).Trim
                            End If
                            If productid.Trim = "" Then
                                productid = ObjectsTable.Rows(i).Cells(3).Text
                                productid = HttpUtility.HtmlDecode(Mid(productid, 1, productid.IndexOf("<")))
                            End If
                            For j = 0 To UBound(UpdatesFileLines)
                                Try

                                    sparts = Split(UpdatesFileLines(j), ",")
                                    If sparts(0) = productid And Not (IsDownloadPending(productid)) Then
                                        pending_line = pending_line & vbCrLf & UpdatesFileLines(j)
                                        Exit For
                                    End If
                                Catch ex
                                    Exit For
                                End Try
                            Next j
                        End If
                    Catch ex2
                    End Try
                Next

                ' The file is written only when something new was chosen, and the result of
                ' AppendToFile is not checked.
                If pending_line <> "" Then
                    Dim rv As String = ""
                    rv = AppendToFile(app_path & "\updates2\DownloadPending.txt", pending_line)
                End If

                ' DownloadPending.txt is written before this call, so the status rows include the
                ' new packages. DownLoadingNext is cleared so the first poll that finds no
                ' downloads allows one last refresh.
                EnableDownloadStatusPage()
                DownLoadingNext = False
                hs.UpdaterStartDownloads()

        End Select

    End Sub
    ''' <summary>
    ''' Only the review and install steps go back, and both return to the full list.
    ''' </summary>
    Private Sub ButPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButPrev.Click
        Dim cp As String = Session.Item("page")
        Select Case cp
            Case "updates_review"
                Navigate_Page("updates_review", "updates_list")
            Case "updates_install"
                Navigate_Page("updates_install", "updates_list")
        End Select

    End Sub

    ''' <summary>
    ''' During install, this sets cancel_pending, calls UpdaterStopDownloading and disables the two
    ''' buttons before returning to the list. DownloadPending.txt is left alone, so queued names
    ''' still show as Download Pending.
    ''' </summary>
    Private Sub ButMore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButMore.Click

        If Session.Item("page") = "updates_install" Then
            Session.Item("cancel_pending") = Session.Item("page")
            hs.UpdaterStopDownloading()
            ButCancelPending.Enabled = False
            ButMore.Enabled = False
        End If
        Navigate_Page(Session("page"), "updates_list")

    End Sub
    ''' <summary>
    ''' Clears read-only on pending.txt and DownloadPending.txt, then deletes both so no package is
    ''' marked pending or queued. File errors are ignored.
    ''' </summary>
    Private Sub ButCancelPending_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButCancelPending.Click

        Try
            File.SetAttributes(hs.GetAppPath & "\updates2\pending.txt", FileAttributes.Normal)
        Catch ex As Exception

        End Try
        Try
            File.SetAttributes(hs.GetAppPath & "\updates2\DownloadPending.txt", FileAttributes.Normal)
        Catch ex As Exception

        End Try
        Try
            File.Delete(hs.GetAppPath & "\updates2\pending.txt")
            File.Delete(hs.GetAppPath & "\updates2\DownloadPending.txt")
        Catch ex As Exception
        End Try

        PlaceHolder1.Visible = True
        PlaceHolder2.Visible = False
        LblMessage.Visible = False
        ' In the install step the list is not rebuilt now; cancel_pending makes the next request
        ' draw it. Other steps go straight to the list, which rereads the now missing pending
        ' files.
        If Session.Item("page") = "updates_install" Then

            Session.Item("cancel_pending") = Session.Item("page")
            Session.Item("page") = "updates_list"
            hs.UpdaterStopDownloading()
            ButCancelPending.Enabled = False
            ButMore.Enabled = False
        Else
            Navigate_Page(Session.Item("page"), "updates_list")
        End If
    End Sub

    ''' <summary>
    ''' Reads fname line by line into FileLines, removing tabs, trimming, and dropping blank lines
    ''' and lines that start with '. FileLines(k) holds the k-th kept line, and the array always
    ''' ends with one empty slot. With Get_Remote_Updates True, a line starting with @ is replaced
    ''' by the first line fetched from the address after the @.
    ''' </summary>
    Private Function LoadUpdatesFile(ByVal fname As String, ByRef FileLines() As String, _
                      Optional ByRef Get_Remote_Updates As Boolean = False) As Boolean
        Dim FileNumber As Integer
        Dim TextLine As String = ""
        Dim tmpstr As String = ""
        Dim fl_parts() As String
        Dim nlines As Integer = 0
        Dim response As String
        Dim ST_Timeout As Short

        LoadUpdatesFile = False
        FileNumber = FreeFile()

        ' Starts with a single empty slot. If the open fails, that is all FileLines holds,
        ' LblMessage shows the error and the result stays False.
        FileLines = New String(0) {}

        Try
            FileOpen(FileNumber, fname, OpenMode.Binary, OpenAccess.Read)
        Catch ex As Exception
            LblMessage.Text = "Error opening updates file: " & ex.Message
            Exit Function
        End Try

        While Not EOF(FileNumber)
            Try
                TextLine = LineInput(FileNumber)
            Catch ex As Exception
                Exit While
            End Try

            Try

                Dim i As Short
                TextLine = Replace(TextLine, Chr(9), "")
                TextLine = Trim(TextLine)

                'are we at top line?
                If Mid(TextLine, 1, 1) = "@" And Get_Remote_Updates Then
                    'look for updates file on server
                    tmpstr = Mid(TextLine, 2)  'pointer to filename
                    Try
                        ' Only addresses starting with http are fetched. The remote timeout is set
                        ' to 30 for this call and restored in the Finally block even if GetURL
                        ' throws.
                        If Mid(tmpstr.ToLower, 1, 4) = "http" Then

                            ST_Timeout = hs.GetRemoteTimeout()
                            hs.SetRemoteTimeout(30)
                            Try
                                response = hs.GetURL(tmpstr, "", True, 80, False).Trim
                            Finally
                                hs.SetRemoteTimeout(ST_Timeout)
                            End Try
                            ' A reply starting with error becomes a placeholder line with mask
                            ' &hFF and type 999, drawn as a greyed row. Otherwise only the reply's
                            ' first line is kept, and a reply that is itself a section heading is
                            ' dropped.
                            If Mid(response.ToLower, 1, 5) = "error" Then
                                'put in dummary entry that shows this is unavailable
                                TextLine = "(U1) Plug-in information is temporarily unavailable,,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
                                hs.WriteLog("Updater", "An item in the Updater is temporarily unavailable due to" & Mid(response, 6))
                            Else
                                If response.Contains(vbCr) Then
                                    TextLine = Left(response, InStr(response, vbCr) - 1).Trim
                                Else
                                    TextLine = response.Trim
                                End If
                                If TextLine.StartsWith("%") Or TextLine.StartsWith("'%") Then
                                    TextLine = ""
                                End If
                            End If
                        ElseIf Mid(tmpstr.ToLower, 1, 3) = "ftp" Then
                            hs.WriteLog("Updater", "FTP is not supported for remote updates")
                            TextLine = ""
                        Else
                            hs.WriteLog("Updater", "Error accessing remote update, unknown protocol: " & TextLine)
                            TextLine = ""
                        End If
                    Catch ex As Exception
                        ' Any exception while fetching gives the same kind of placeholder, so the
                        ' list still shows that an entry is missing.
                        TextLine = "(U2) Plug-in information is temporarily unavailable,,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
                    End Try
                End If

                ' '%<HS lines lose their leading quote, so heading settings survive the comment
                ' filter below.
                If Left(TextLine.Trim, 6) = "'%<HS " Then
                    TextLine = Mid(TextLine.Trim, 2)
                End If

                ' Every comma field of a kept line is trimmed and the fields are joined again, so
                ' Foo , 1.0 ,x becomes Foo,1.0,x. After the first kept line the array has two
                ' slots, index 0 filled and index 1 empty.
                If TextLine.Trim <> "" And Left(TextLine.Trim, 1) <> "'" Then
                    nlines += 1
                    ReDim Preserve FileLines(nlines)
                    fl_parts = Split(TextLine.Replace(Chr(9), ""), ",")
                    If UBound(fl_parts) > 0 Then
                        For i = 0 To UBound(fl_parts)
                            fl_parts(i) = fl_parts(i).Trim
                        Next
                        TextLine = Join(fl_parts, ",")
                    End If
                    FileLines(nlines - 1) = TextLine
                End If

            Catch ex As Exception
                ' A failure on one line is logged, that line is skipped, and reading goes on.
                hs.WriteLog("Updater", "Error accessing remote update: " & TextLine & ", " & ex.Message)
            End Try

        End While

        FileClose(FileNumber)
        LoadUpdatesFile = True

    End Function
    ''' <summary>
    ''' True when the first comma field of some line in pendingparts equals pname exactly, including
    ''' case. False when pendingparts is Nothing, which happens before LoadPendingFile has run.
    ''' </summary>
    Private Function IsPending(ByVal pname As String) As Boolean
        Dim sparts() As String
        Dim i As Integer

        If pendingparts Is Nothing Then
            IsPending = False
            Exit Function
        End If


        For i = 0 To UBound(pendingparts)
            sparts = Split(pendingparts(i), ",")
            Try
                If sparts(0) = pname Then
                    IsPending = True
                    Exit Function
                End If
            Catch ex As Exception
                IsPending = False
                Exit Function
            End Try
        Next

        IsPending = False
    End Function
    ''' <summary>
    ''' Same match as IsPending, but against the lines of DownloadPending.txt held in downloadparts.
    ''' </summary>
    Private Function IsDownloadPending(ByVal pname As String) As Boolean
        Dim sparts() As String
        Dim i As Integer

        If downloadparts Is Nothing Then
            IsDownloadPending = False
            Exit Function
        End If


        For i = 0 To UBound(downloadparts)
            sparts = Split(downloadparts(i), ",")
            Try
                If sparts(0) = pname Then
                    IsDownloadPending = True
                    Exit Function
                End If
            Catch ex As Exception
                IsDownloadPending = False
                Exit Function
            End Try
        Next

        IsDownloadPending = False
    End Function

    ''' <summary>
    ''' Reloads pendingparts from updates2\pending.txt, skipping empty lines. The array is reset
    ''' first, so a missing file leaves only the empty slot and nothing counts as pending.
    ''' </summary>
    Private Sub LoadPendingFile()
        Dim sfile As String = ""
        Dim FileNumber As Integer
        Dim TextLine As String = ""
        Dim nlines As Integer = 0

        pendingparts = New String(0) {}

        FileNumber = FreeFile()
        Try
            sfile = hs.GetAppPath & "\updates2\pending.txt"
            FileOpen(FileNumber, sfile, OpenMode.Binary, OpenAccess.Read)
        Catch ex As Exception
            Exit Sub
        End Try
        While Not EOF(FileNumber)
            Try
                TextLine = LineInput(FileNumber)
            Catch ex As Exception
                Exit While
            End Try
            If TextLine <> "" Then
                nlines += 1
                ReDim Preserve pendingparts(nlines)
                pendingparts(nlines - 1) = TextLine
            End If

        End While

        FileClose(FileNumber)

    End Sub
    ''' <summary>
    ''' Reloads downloadparts from updates2\DownloadPending.txt, which Navigate_Page appends to and
    ''' ButCancelPending_Click deletes. As with pending.txt, a missing file leaves nothing queued.
    ''' </summary>
    Private Sub LoadDownloadFile()
        Dim sfile As String = ""
        Dim FileNumber As Integer
        Dim TextLine As String = ""
        Dim nlines As Integer = 0

        downloadparts = New String(0) {}

        FileNumber = FreeFile()
        Try
            sfile = hs.GetAppPath & "\updates2\DownloadPending.txt"
            FileOpen(FileNumber, sfile, OpenMode.Binary, OpenAccess.Read)
        Catch ex As Exception
            Exit Sub
        End Try
        While Not EOF(FileNumber)
            Try
                TextLine = LineInput(FileNumber)
            Catch ex As Exception
                Exit While
            End Try
            If TextLine <> "" Then
                nlines += 1
                ReDim Preserve downloadparts(nlines)
                downloadparts(nlines - 1) = TextLine
            End If

        End While

        FileClose(FileNumber)

    End Sub
End Class
