' An ASP.NET page lets a user toggle dates on a calendar, keeps the chosen set in session state
' and shows it as a comma-separated list in a text box. Page_Load gets the hs object from the
' request context items, checks user rights and reads an event reference from the query string.
' When that reference differs from the one stored in session, the whole session is cleared, which
' drops dates kept for another event. Postback events run after Load, so the selection handler
' then merges each clicked date into the session collection and rebuilds the text.
Imports System.Web.UI.WebControls

Public Class HS_Calendar
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents HSCal As System.Web.UI.WebControls.Calendar
    Protected WithEvents DateSelect As System.Web.UI.WebControls.TextBox
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Public hs As Object
    ''' <summary>
    ''' Holds the accumulated dates, reloaded from session key "selected_dates" on each selection
    ''' change. It stays Nothing until the first date is picked.
    ''' </summary>
    Public dteList As SelectedDatesCollection
    Public selDate As SelectedDatesCollection
    ''' <summary>
    ''' A new page instance is created for each request, so this is 0 when Page_Load starts and is
    ''' then set from the query string.
    ''' </summary>
    Public EvRef As Integer = 0
    Public ev As Object
    Public dte As Date

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Me.Context.ApplicationInstance
        End Get
    End Property

    Protected Sub Calendar1_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles HSCal.Init

    End Sub

    Protected Sub Calendar1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles HSCal.SelectionChanged
        selDate = HSCal.SelectedDates

        Dim sList As String = ""

        Dim arrData As New ArrayList

        ' retrieve dates from previous session
        If Not Session("selected_dates") Is Nothing Then
            dteList = CType(Session("selected_dates"), SelectedDatesCollection)
        End If

        ' Each selected date toggles. If it is already stored it is removed, otherwise it is
        ' added. With no stored list, one is built from arrData. Example: stored {3 May}, clicking
        ' 3 May leaves it empty, and clicking 4 May then gives {4 May}.
        For Each dte In selDate
            If Not dteList Is Nothing Then
                If dteList.Contains(dte) Then
                    dteList.Remove(dte)
                Else
                    dteList.Add(dte)
                End If
            Else
                arrData.Add(dte)
                dteList = New SelectedDatesCollection(arrData)
            End If
        Next

        ' update session variable
        Session("selected_dates") = dteList

        ' Starting with a single space lets the Trim test treat the text as empty, so the first
        ' date gets no leading comma. With no dates, the box receives the space.
        sList = " "
        If Not dteList Is Nothing Then
            For Each dte In dteList
                If Len(sList.Trim) = 0 Then
                    sList = dte.ToShortDateString
                Else
                    sList = sList + ", " + dte.ToShortDateString()
                End If
            Next
        End If

        DateSelect.Text = sList


    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sPath As String

        Dim u As System.Web.UI.WebControls.Unit = New System.Web.UI.WebControls.Unit(442, System.Web.UI.WebControls.UnitType.Pixel)

        '----------------------------------------------
        ' get a reference to the HomeSeer object
        Dim p As HS_Calendar = CType(sender, HS_Calendar)

        Try
            ' get a reference to the hs object
            hs = p.Context.Items("Content")

            If hs Is Nothing Then
                If hs Is Nothing Then
                    Response.Write("Could not get access to HomeSeer object, is HomeSeer running?")
                End If
            End If
            sPath = hs.GetAppPath
        Catch EX As Exception
            Response.Write("Error getting hs reference: " & EX.Message)
            Exit Sub
        End Try

        ' check homeseer data is accessible and user has sufficient privilege
        If Not hs.WEBCheckUserRights(2) Then
            Response.Write("You do not have permission to access this page.")
            ' When the rights check fails, the calendar is disabled and loading stops before any
            ' event lookup or session change.
            HSCal.Enabled = False
            Exit Sub
        End If

        '--------------------------------
        ' read the event reference from the URL query string, if present
        If EvRef = 0 Then
            ' no event reference yet -- see if calling ref param is in the url
            Try
                ' Val reads only leading numeric text, so "12abc" gives 12 and non-numeric text
                ' gives 0. A missing parameter makes Trim throw, and the catch leaves 0.
                EvRef = CInt(Val(Request.QueryString("EvRef").Trim))
            Catch EX As Exception
                EvRef = 0
            End Try
        End If


        If EvRef > 0 Then
            ' get the event information from homeseer
            Try
                ev = hs.GetEventByRef(EvRef)
            Catch EX As Exception
                ev = Nothing
            End Try

            ' An unknown reference ends loading before the session keys are touched, so the
            ' previous event's dates stay in session.
            If ev Is Nothing Then
                Exit Sub
            End If

        End If

        '----------------------------------------
        ' set session vars
        '
        If Session("event_reference") Is Nothing Then
            Session("event_reference") = 0
        End If
        If Session("event_reference") <> EvRef Then
            Session("event_reference") = EvRef
        End If
        '-------------------------
        ' reset session data if necessary
        If Session("previous_reference") Is Nothing Then
            Session("previous_reference") = 0
        End If

        ' Switching events wipes every session value, including selected_dates. Both references
        ' are then restored, so later requests with the same EvRef keep their dates. Example:
        ' previous 5 and now 7 clears the session, then sets both keys to 7 with a 10-minute
        ' timeout.
        If EvRef <> Session("previous_reference") Then
            Session.Clear()
            Session.Timeout = 10

            Session("event_reference") = EvRef
            Session("previous_reference") = EvRef


        End If


    End Sub

End Class
