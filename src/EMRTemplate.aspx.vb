Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Web Forms page for editing a set of EMR item rows in a repeater, adding and deleting rows
''' through repeater commands, saving each non-blank row as an EMRTemplateDto, and serving template
''' lookups to client script through a page method.
''' </summary>
Public Class EMR_EMRTemplate
    Inherits System.Web.UI.Page

    '''<summary>
    '''ScriptManager1 control.
    '''</summary>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''txtScreenType control.
    '''</summary>
    Protected WithEvents txtScreenType As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnChanged control.
    '''</summary>
    Protected WithEvents hdnChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtDesc control.
    '''</summary>
    Protected WithEvents txtDesc As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtKeyword control.
    '''</summary>
    Protected WithEvents txtKeyword As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''cmbStatus control.
    '''</summary>
    Protected WithEvents cmbStatus As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''rptComplaintExam control.
    '''</summary>
    Protected WithEvents rptComplaintExam As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''hidRptRowCount control.
    '''</summary>
    Protected WithEvents hidRptRowCount As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''btnClear control.
    '''</summary>
    Protected WithEvents btnClear As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btSave control.
    '''</summary>
    Protected WithEvents btSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UpdPanel control.
    '''</summary>
    Protected WithEvents UpdPanel As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''MedicalHistory control.
    '''</summary>
    Protected WithEvents MedicalHistory As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' On the first request, checks the session, binds the default items and records how many rows
    ''' were bound. Every later postback, including repeater commands and saves, sets hdnChanged to
    ''' "1" instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then

            Dim objgen As GenFunction
            objgen = New GenFunction
            ' Runs before LoadItems, which reads Session("DoCode") to choose the doctor's
            ' favourite items.
            objgen.CheckSession()
            LoadItems()
            ' Set only on the first load; later adds and deletes rebind the repeater without
            ' updating this count on the server.
            hidRptRowCount.Value = rptComplaintExam.Items.Count
        Else
            hdnChanged.Value = "1"
        End If


    End Sub

    ''' <summary>
    ''' Binds the repeater to the doctor's favourite items for the requested Type, falling back to
    ''' the full item list when there are no favourites. Returns True once bound; on any exception
    ''' it logs, shows a client error and returns False, leaving the repeater as it was.
    ''' </summary>
    Private Function LoadItems() As Boolean
        Dim bll As EMRItemBLL = New EMRItemBLL()
        Dim dt As DataTable = New DataTable()
        Try
            ' Val turns the Type query value into a number, so a missing or non-numeric value
            ' becomes 0 rather than throwing.
            dt = bll.GetEmrFavouriteItems(Val(Request("Type")), Session("DoCode"), "", "")

            If dt.Rows.Count = 0 Then
                ' The fallback passes the raw Type string, not the Val result used for the
                ' favourites query.
                dt = bll.GetEmrItems(Request("Type"), "", "", "")
            End If

            rptComplaintExam.DataSource = dt
            rptComplaintExam.DataBind()
            Return True
        Catch ex As Exception
            Dim objgen As GenFunction
            objgen = New GenFunction
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Load Items.');", False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the repeater rows from the complaint or exam data already recorded for this visit's
    ''' consultation. It seeds the client serial counter, tags the past-history row and, for
    ''' complaints, marks details boxes whose item is flagged as mandatory.
    ''' </summary>
    Private Function LoadComplaints() As Boolean
        Dim objHisSett As DoctorSettingsDto = New DoctorSettingsDto
        Dim objsetbll As SettingsBLL = New SettingsBLL
        objHisSett = objsetbll.GetDoctorSettings(Request("DoCode"))

        Dim bll As EMRItemBLL = New EMRItemBLL()
        Dim dr As DataRow
        Dim dtLastData As DataTable = New DataTable()
        Dim dtData As DataTable = New DataTable()
        Dim LastCompItem As Integer = 0
        Dim optCtrl As OpConsultDto = New OpConsultDto
        Dim optCtrlBll As OpConsultBLL = New OpConsultBLL
        Dim SerialNo As Integer = 0
        Dim LastItemName As String = ""
        Dim strRepKey As String = ""

        Dim ComplaintsData As DataTable
        ComplaintsData = New DataTable()
        ' The consultation's OpnKey is what LoadCompExam uses below to find the rows already
        ' entered for this visit, patient and doctor.
        optCtrl = optCtrlBll.GetOpConsultation(Request("VisitNo"), Request("pt_no"), Request("DoCode"), "N")

        ' These nine column names are shared with LoadRepeater and the ItemCommand handler so that
        ' every table bound to the repeater has the same shape.
        dtData.Columns.Add("Slno")
        dtData.Columns.Add("Desc")
        dtData.Columns.Add("ItemSlno")
        dtData.Columns.Add("Period")
        dtData.Columns.Add("PeriodType")
        dtData.Columns.Add("Details")
        dtData.Columns.Add("RepKey")
        dtData.Columns.Add("EDC_CONTROLTYPE")
        dtData.Columns.Add("EDC_CONTROLDATA")

        ' For Type "10" only, looks up the item serial of the PASTHISTORY column. It stays ""
        ' otherwise or when the lookup returns no rows.
        If Request("Type") <> Nothing Then
            If Request("Type") = "10" Then
                Dim bllP As EMRItemBLL = New EMRItemBLL()
                Dim dtP As DataTable
                dtP = bllP.GetEMRPastHistoryColumn("10", "PASTHISTORY")
                If dtP.Rows.Count <> 0 Then
                    strRepKey = dtP.Rows(0)("EDN_SLNO")
                End If
            End If
        End If

        ' LastItemName is still "" here, so no item-name filter is applied.
        dtLastData = bll.LoadCompExam(optCtrl.OpnKey, Val(Request("Type")), Request("pt_no"), Request("DoCode"), LastItemName, "", 0)

        If dtLastData.Rows.Count > 0 Then
            If Not IsDBNull(dtLastData.Rows(dtLastData.Rows.Count - 1)("ITEMSLNO")) Then
                ' Seeds the client counter hdnCompSerial with the last row's ITEMSLNO plus 5.
                ' Because + binds tighter than &, an ITEMSLNO of 20 is written as 25, and AddRow
                ' later adds 5 more on each add.
                RunScript("$('#hdnCompSerial').val('" & dtLastData.Rows(dtLastData.Rows.Count - 1)("ITEMSLNO") + 5 & "');", True)
            End If

            LastCompItem = 1
        Else
            LastCompItem = 0
        End If

        ' Serial numbers restart at 1 and follow the order of the returned rows, whatever Slno
        ' values were stored before.
        For Count As Integer = 0 To dtLastData.Rows.Count - 1
            SerialNo = SerialNo + 1
            dr = dtData.NewRow()
            dr("Slno") = SerialNo
            dr("Desc") = dtLastData.Rows(Count)("DESCRIPTION")
            dr("ItemSlno") = dtLastData.Rows(Count)("ITEMSLNO")
            dr("Period") = dtLastData.Rows(Count)("PERIOD")
            dr("PeriodType") = dtLastData.Rows(Count)("PERIODTYPE")
            dr("Details") = dtLastData.Rows(Count)("REMARKS")
            ' Matching rows get RepKey "PASTHISTORY", which ItemDataBound uses to prefill an empty
            ' details box with the patient's past history.
            If dtLastData.Rows(Count)("ITEMSLNO").ToString() = strRepKey Then
                dr("RepKey") = "PASTHISTORY"
            Else
                dr("RepKey") = ""
            End If
            dr("EDC_CONTROLTYPE") = dtLastData.Rows(Count)("EDC_CONTROLTYPE")
            dr("EDC_CONTROLDATA") = dtLastData.Rows(Count)("EDC_CONTROLDATA")
            dtData.Rows.Add(dr)
        Next

        rptComplaintExam.DataSource = dtData
        rptComplaintExam.DataBind()
        ' With AutoSelect=Y, LoadRepeater rebinds the repeater, and the footer row (the repeater's
        ' last control) is hidden so no new rows can be typed in.
        If Request("AutoSelect") = "Y" Then
            LoadRepeater()
            rptComplaintExam.Controls(rptComplaintExam.Controls.Count() - 1).FindControl("trFooter").Visible = False
            If rptComplaintExam.Items.Count > 0 Then
                rptComplaintExam.Items(0).FindControl("txtDetails").Focus()
            End If
        End If

        ' The mandatory check applies only to complaints (Type 10), and only when the doctor has
        ' at least one item with EDC_MANDATORYCOMPLAINTS='Y'.
        If Val(Request("Type")) = 10 Then 'Complaint
            Dim cBll As EMRItemBLL = New EMRItemBLL()
            Dim dtMandatory As DataTable
            dtMandatory = cBll.CheckMandatory(Request("DoCode"), Request("Type"))
            If dtMandatory.Rows.Count > 0 Then
                If dtMandatory.Select("EDC_MANDATORYCOMPLAINTS='Y'").Count > 0 Then
                    If rptComplaintExam.Items.Count > 0 Then
                        For i As Integer = 0 To rptComplaintExam.Items.Count() - 1 Step 1

                            With rptComplaintExam.Items(i)
                                Dim ItemSlno As Long = Val(CType(.FindControl("txtItemSlno"), HtmlInputHidden).Value)

                                ' Loads the stored settings for each row's item serial. Only
                                ' entries whose EDN_SLNO equals that row's serial and are flagged
                                ' 'Y' mark the row.
                                ComplaintsData = cBll.LoadPrevData(Request("DoCode"), ItemSlno)
                                If ComplaintsData.Rows.Count > 0 Then
                                    For p As Integer = 0 To ComplaintsData.Rows.Count - 1

                                        If ComplaintsData.Rows(p)("EDN_SLNO") = CType(.FindControl("txtItemSlno"), HtmlInputHidden).Value Then
                                            If ComplaintsData.Rows(p)("EDC_MANDATORYCOMPLAINTS") = "Y" Then
                                                Dim txtDetails As HtmlTextArea = CType(.FindControl("txtDetails"), HtmlTextArea)
                                                ' Appends to any existing class. If the textarea had
                                                ' no class attribute, the result is " Mandatory"
                                                ' with a leading space.
                                                txtDetails.Attributes.Add("class", txtDetails.Attributes("class") & " Mandatory")
                                            End If
                                        Else
                                        End If
                                    Next
                                End If
                            End With

                        Next
                    End If
                End If
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Rebinds the repeater to a new table with the shared nine columns and no rows. It then
    ''' focuses the last row's details box for Types 2, 5, 6, 8 and 10, or its period box otherwise,
    ''' and hides the dictation indicator.
    ''' </summary>
    Private Function LoadRepeater() As Boolean
        Dim dtSearch As DataTable = New DataTable()


        Dim strRepKey As String = ""

        dtSearch.Columns.Add("Slno")
        dtSearch.Columns.Add("Desc")
        dtSearch.Columns.Add("ItemSlno")
        dtSearch.Columns.Add("Period")
        dtSearch.Columns.Add("PeriodType")
        dtSearch.Columns.Add("Details")
        dtSearch.Columns.Add("RepKey")
        dtSearch.Columns.Add("EDC_CONTROLTYPE")
        dtSearch.Columns.Add("EDC_CONTROLDATA")


        If Request("Type") <> Nothing Then
            If Request("Type") = "10" Then
                Dim bllP As EMRItemBLL = New EMRItemBLL()
                Dim dtP As DataTable
                dtP = bllP.GetEMRPastHistoryColumn("10", "PASTHISTORY")
                If dtP.Rows.Count <> 0 Then
                    strRepKey = dtP.Rows(0)("EDN_SLNO")
                End If
            End If
        End If

        ' Binding the table fires ItemDataBound for each item. An exception from there is logged
        ' and reported as a failure to load complaints.
        Try
            rptComplaintExam.DataSource = dtSearch
            rptComplaintExam.DataBind()
            If rptComplaintExam.Items.Count > 0 Then
                Select Case Val(Request("Type"))
                    Case 2, 5, 6, 8, 10
                        rptComplaintExam.Items(rptComplaintExam.Items.Count - 1).FindControl("txtDetails").Focus()
                    Case Else
                        rptComplaintExam.Items(rptComplaintExam.Items.Count - 1).FindControl("txtPeriod").Focus()
                End Select
            End If
            ' Wrapped in a document-ready handler, so the indicator is hidden only after the page
            ' has loaded.
            RunScript(" $('#divDictIndicator').hide();", True)
            Return True
        Catch ex As Exception
            Dim objgen As GenFunction
            objgen = New GenFunction
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Load Complaints.');", False)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Handles AddRow and DeleteRow. Because the repeater is not rebound from stored data on
    ''' postback, each command rebuilds a DataTable from the values posted in the current item
    ''' controls, changes it and rebinds, so typed text survives. Slno is always renumbered from 1.
    ''' </summary>
    Protected Sub rptComplaintExam_ItemCommand(ByVal source As Object, _
                          ByVal e As RepeaterCommandEventArgs) _
      Handles rptComplaintExam.ItemCommand

        Try
            Dim dt As DataTable = New DataTable
            Dim dr As DataRow
            Dim SerialNo As Integer
            Dim rowSerial As HtmlInputHidden
            Dim I As Integer
            Dim DeleteSerialNo As String

            SerialNo = 0
            ' Cleared at the start of every command and set to "Y" only when an AddRow reaches the
            ' rebind.
            ViewState("Added") = ""

            Select Case e.CommandName
                Case "AddRow"

                    With rptComplaintExam

                        dt.Columns.Add("Slno")
                        dt.Columns.Add("Desc")
                        dt.Columns.Add("ItemSlno")
                        dt.Columns.Add("Period")
                        dt.Columns.Add("PeriodType")
                        dt.Columns.Add("Details")
                        dt.Columns.Add("RepKey")
                        dt.Columns.Add("EDC_CONTROLTYPE")
                        dt.Columns.Add("EDC_CONTROLDATA")

                        For I = 0 To rptComplaintExam.Items.Count - 1
                            dr = dt.NewRow()
                            SerialNo = SerialNo + 1
                            ' The column was added as "Slno". DataTable column lookup falls back
                            ' to case-insensitive matching, so "SlNo" still resolves to it.
                            dr("SlNo") = SerialNo
                            dr("Desc") = CType(.Items(I).FindControl("lblItem"), Label).Text
                            ' A blank item serial is stored as DBNull, not "". That affects the
                            ' duplicate check below, because a DBNull never matches
                            ' ItemSlno='...'.
                            If CType(.Items(I).FindControl("txtItemSlno"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                dr("ItemSlno") = CType(.Items(I).FindControl("txtItemSlno"), HtmlInputHidden).Value.Trim()
                            Else
                                dr("ItemSlno") = DBNull.Value
                            End If
                            dr("Period") = CType(.Items(I).FindControl("txtPeriod"), HtmlInputText).Value
                            ' Stores the dropdown's index rather than its value. ItemDataBound
                            ' assigns the txtPeriodType value back to SelectedIndex, so the index
                            ' form round-trips.
                            dr("PeriodType") = CType(.Items(I).FindControl("cmbPeriodType"), HtmlSelect).SelectedIndex
                            dr("Details") = CType(.Items(I).FindControl("txtDetails"), HtmlTextArea).Value
                            dr("EDC_CONTROLTYPE") = CType(.Items(I).FindControl("hdnCntrlType"), HtmlInputHidden).Value
                            dr("EDC_CONTROLDATA") = CType(.Items(I).FindControl("hdnCntrlFormat"), HtmlInputHidden).Value
                            dt.Rows.Add(dr)
                        Next

                    End With

                    ' The footer is the repeater's last control, and its first child holds the
                    ' footer's input controls.
                    Dim FooterRow As Control = rptComplaintExam.Controls(rptComplaintExam.Controls.Count() - 1).Controls(0)
                    ' With no footer description, the sub exits before any rebind, so the table
                    ' just built is discarded and the indicator script at the end is not
                    ' registered.
                    If CType(FooterRow.FindControl("txtFootDesc"), HtmlInputText).Value <> "" Then
                        rowSerial = FooterRow.FindControl("txtFootItemSerial")
                    Else
                        Exit Sub
                    End If
                    ' A footer serial of "0" is added without a duplicate check. Any other serial
                    ' already present in the table jumps to the warning. The numeric comparison
                    ' throws on a non-numeric serial, which the outer Catch reports.
                    If rowSerial.Value.Trim.Length > 0 AndAlso rowSerial.Value = 0 Then

                    ElseIf (dt.Select("ItemSlno='" & rowSerial.Value.Replace("'", "''") & "'").Count <> 0) Then
                        GoTo AddItem
                    End If

                    dr = dt.NewRow()
                    SerialNo = SerialNo + 1
                    dr("SlNo") = SerialNo
                    dr("Desc") = CType(FooterRow.FindControl("txtFootDesc"), HtmlInputText).Value
                    ' The footer serial is stored as typed, so an empty serial is kept as ""
                    ' rather than DBNull.
                    dr("ItemSlno") = rowSerial.Value
                    dr("Period") = CType(FooterRow.FindControl("txtFootPeriod"), HtmlInputText).Value
                    dr("PeriodType") = CType(FooterRow.FindControl("cmbPeriodType"), HtmlSelect).SelectedIndex
                    dr("Details") = CType(FooterRow.FindControl("txtFootItemDesc"), HtmlTextArea).Value
                    dr("EDC_CONTROLTYPE") = CType(FooterRow.FindControl("hdnFooterCntrlType"), HtmlInputHidden).Value
                    dr("EDC_CONTROLDATA") = CType(FooterRow.FindControl("hdnFooterCntrlFormat"), HtmlInputHidden).Value

                    dt.Rows.Add(dr)

                    ' Skips the duplicate warning after a successful add.
                    GoTo EndAdd

AddItem:
                    ' Only a non-empty, non-zero duplicate serial is rejected with a warning.
                    ' Otherwise control falls through to EndAdd and rebinds the existing rows
                    ' without the footer entry.
                    If rowSerial.Value.Trim.Length > 0 AndAlso rowSerial.Value <> 0 Then
                        RunScript("ShowError('Warning','Item already added');", False)
                        CType(FooterRow.FindControl("txtFootDesc"), HtmlInputText).Focus()
                        Exit Sub
                    End If
EndAdd:
                    ' Keeps the client counter in step with the +5 seed written by LoadComplaints,
                    ' e.g. 25 becomes 30.
                    RunScript("$('#hdnCompSerial').val(parseFloat($('#hdnCompSerial').val()) + 5);", True)
                    FooterRow = Nothing
                    ViewState("Added") = "Y"
                    dt.AcceptChanges()

                    rptComplaintExam.DataSource = dt
                    rptComplaintExam.DataBind()

                    ' Binding recreates the footer controls, so the footer is looked up again
                    ' before focusing its description box.
                    rptComplaintExam.Controls(rptComplaintExam.Controls.Count() - 1).Controls(0).FindControl("txtFootDesc").Focus()

                ' Keeps every row whose hdnRowSlno differs from the command argument and renumbers
                ' the rest. For example, deleting row 2 of rows 1, 2 and 3 leaves old row 3 as
                ' Slno 2. If nothing matches, all rows are kept.
                Case "DeleteRow"

                    DeleteSerialNo = ""
                    With rptComplaintExam

                        dt.Columns.Add("SlNo")
                        dt.Columns.Add("Desc")
                        dt.Columns.Add("ItemSlno")
                        dt.Columns.Add("Period")
                        dt.Columns.Add("PeriodType")
                        dt.Columns.Add("Details")
                        dt.Columns.Add("RepKey")
                        dt.Columns.Add("EDC_CONTROLTYPE")
                        dt.Columns.Add("EDC_CONTROLDATA")

                        For I = 0 To rptComplaintExam.Items.Count - 1
                            If e.CommandArgument <> CType(.Items(I).FindControl("hdnRowSlno"), HtmlInputHidden).Value Then
                                dr = dt.NewRow()
                                SerialNo = SerialNo + 1
                                dr("SlNo") = SerialNo
                                dr("Desc") = CType(.Items(I).FindControl("lblItem"), Label).Text
                                If CType(.Items(I).FindControl("txtItemSlno"), HtmlInputHidden).Value.Trim.Length > 0 Then
                                    dr("ItemSlno") = CType(.Items(I).FindControl("txtItemSlno"), HtmlInputHidden).Value.Trim()
                                Else
                                    dr("ItemSlno") = DBNull.Value
                                End If
                                dr("Period") = CType(.Items(I).FindControl("txtPeriod"), HtmlInputText).Value
                                dr("PeriodType") = CType(.Items(I).FindControl("cmbPeriodType"), HtmlSelect).SelectedIndex
                                dr("Details") = CType(.Items(I).FindControl("txtDetails"), HtmlTextArea).Value
                                dr("EDC_CONTROLTYPE") = CType(.Items(I).FindControl("hdnCntrlType"), HtmlInputHidden).Value
                                dr("EDC_CONTROLDATA") = CType(.Items(I).FindControl("hdnCntrlFormat"), HtmlInputHidden).Value
                                dt.Rows.Add(dr)
                            Else
                                DeleteSerialNo = CType(.Items(I).FindControl("txtItemSlno"), HtmlInputHidden).Value.Trim()
                            End If
                        Next

                    End With

                    dt.AcceptChanges()

                    rptComplaintExam.DataSource = dt
                    rptComplaintExam.DataBind()

                    rptComplaintExam.Controls(rptComplaintExam.Controls.Count() - 1).Controls(0).FindControl("txtFootDesc").Focus()

            End Select

            ' Registered without the ready wrapper, because addScriptTag defaults to False.
            RunScript(" $('#divDictIndicator,#divTemplateIndicator').hide();")
        Catch ex As Exception
            Dim objgen As GenFunction
            objgen = New GenFunction
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to Add/Remove Complaint.');", False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for each repeater item as it is bound. It restores the period-type dropdown from the
    ''' hidden txtPeriodType value, then applies per-Type changes: date fields for DATETEXTBOX rows,
    ''' plus, for Type 10, a past-history prefill and a hidden delete icon.
    ''' </summary>
    Protected Sub rptComplaintExam_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptComplaintExam.ItemDataBound
        Dim dropperiodtypes As HtmlSelect = CType(e.Item.FindControl("cmbPeriodType"), HtmlSelect)
        Dim periodtypeval As HtmlInputHidden = CType(e.Item.FindControl("txtPeriodType"), HtmlInputHidden)
        ' Items without txtPeriodType, such as the footer, are skipped by the Nothing check.
        If Not IsNothing(periodtypeval) Then
            If periodtypeval.Value = "" Then
                dropperiodtypes.SelectedIndex = 0
            Else
                ' The string is converted implicitly to an integer index. A non-numeric value
                ' throws, and the exception surfaces in whichever method called DataBind.
                dropperiodtypes.SelectedIndex = periodtypeval.Value
            End If
        End If

        Select Case Val(Request("Type"))
            Case 2, 5, 6, 8

                If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                    Dim ControlType As HtmlInputHidden = CType(e.Item.FindControl("hdnCntrlType"), HtmlInputHidden)
                    Dim ControlData As HtmlInputHidden = CType(e.Item.FindControl("hdnCntrlFormat"), HtmlInputHidden)
                    Dim ControlText As HtmlTextArea
                    ' DATETEXTBOX rows get the DateField class and a data-dateFormat attribute.
                    ' The attribute value includes literal double-quote characters around the
                    ' trimmed format.
                    If ControlType.Value = "DATETEXTBOX" Then
                        ControlText = CType(e.Item.FindControl("txtDetails"), HtmlTextArea)
                        ControlText.Attributes.Add("class", ControlText.Attributes("class") & " DateField")
                        ControlText.Attributes.Add("data-dateFormat", """" & ControlData.Value.Trim & """")
                    End If
                ElseIf e.Item.ItemType = ListItemType.Footer Then


                End If

            ' For complaints, an empty details box on the past-history row is filled from the
            ' patient's recorded past history. Every Type 10 data row loses its delete icon.
            Case 10

                If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                    If CType(e.Item.FindControl("txtDetails"), HtmlTextArea).InnerText = "" Then
                        If CType(e.Item.FindControl("txtRepKey"), HtmlInputHidden).Value = "PASTHISTORY" Then
                            Dim pBLL As PatientHistoryBLL
                            Dim PastHistoryData As DataTable
                            Dim Patno As String
                            Dim VisitNO As String
                            Dim DoCode As String
                            Dim PastHistoryType As String

                            pBLL = New PatientHistoryBLL
                            Patno = Request("pt_no")
                            VisitNO = Request("VisitNo")
                            DoCode = Request("DoCode")

                            ' Trim is called on the raw query values, so a missing pt_no, DoCode
                            ' or VisitNo raises a NullReferenceException here.
                            PastHistoryData = pBLL.LoadPastHistoryCD(Patno.Trim, DoCode.Trim, VisitNO.Trim, "")
                            PastHistoryType = ""

                            If PastHistoryData.Rows.Count <> 0 Then
                                For Each dr As DataRow In PastHistoryData.Rows
                                    ' Values are joined with no separator, so entries "A" and "B"
                                    ' give "AB".
                                    PastHistoryType = PastHistoryType & "" & dr("PASTHISTORY") & ""
                                Next
                                CType(e.Item.FindControl("txtDetails"), HtmlTextArea).InnerText = PastHistoryType
                            End If
                        End If
                    End If
                    e.Item.FindControl("imgDelete").Visible = False

                    Dim ControlType As HtmlInputHidden = CType(e.Item.FindControl("hdnCntrlType"), HtmlInputHidden)
                    Dim ControlData As HtmlInputHidden = CType(e.Item.FindControl("hdnCntrlFormat"), HtmlInputHidden)
                    Dim ControlText As HtmlTextArea
                    If ControlType.Value = "DATETEXTBOX" Then
                        ControlText = CType(e.Item.FindControl("txtDetails"), HtmlTextArea)
                        ControlText.Attributes.Add("class", ControlText.Attributes("class") & " DateField")
                        ControlText.Attributes.Add("data-dateFormat", """" & ControlData.Value.Trim & """")
                    End If

                End If
            ' Types other than 2, 5, 6, 8 and 10 get only the date-field handling.
            Case Else

                If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                    Dim ControlType As HtmlInputHidden = CType(e.Item.FindControl("hdnCntrlType"), HtmlInputHidden)
                    Dim ControlData As HtmlInputHidden = CType(e.Item.FindControl("hdnCntrlFormat"), HtmlInputHidden)
                    Dim ControlText As HtmlTextArea
                    If ControlType.Value = "DATETEXTBOX" Then
                        ControlText = CType(e.Item.FindControl("txtDetails"), HtmlTextArea)
                        ControlText.Attributes.Add("class", ControlText.Attributes("class") & " DateField")
                        ControlText.Attributes.Add("data-dateFormat", """" & ControlData.Value.Trim & """")
                    End If

                End If
        End Select

    End Sub
    ''' <summary>
    ''' Registers the re-enable script after Save returns, whatever the outcome.
    ''' </summary>
    Protected Sub btSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSave.Click
        Save()
        RunScript("$('#btSave').removeAttr('disabled');")
    End Sub
    ''' <summary>
    ''' Checks that a description is entered and that rows exist, then builds one EMRTemplateDto per
    ''' row with non-blank details and saves them as a list. Client messages report each outcome;
    ''' the Finally always re-enables the save button.
    ''' </summary>
    Private Function Save() As Boolean
        Try
            Dim lsttemplate As List(Of EMRTemplateDto)
            Dim bll As EMRItemBLL
            Dim row As Integer
            Dim frm As EMRTemplateDto

            Try
                lsttemplate = New List(Of EMRTemplateDto)
                bll = New EMRItemBLL


                If txtDesc.Value.Trim = "" Then
                    RunScript("ShowError('Warning','Enter template description');")
                    txtDesc.Focus()
                    Return False
                End If


                If rptComplaintExam.Items.Count = 0 Then
                    RunScript("ShowError('Warning','No Data To Save.');")
                    Return False
                End If

                With rptComplaintExam

                    For row = 0 To .Items.Count() - 1

                        If CType(.Items(row).FindControl("txtDetails"), HtmlTextArea).Value.Trim() <> "" Then
                            frm = New EMRTemplateDto

                            ' Val gives 0 for an empty hidden value.
                            frm.TemplateSlno = Val(CType(.Items(row).FindControl("hdnTemplateSlno"), HtmlInputHidden).Value)
                            frm.TemplateType = CType(.Items(row).FindControl("txtDetails"), HtmlTextArea).Attributes("data-templtype")
                            ' Single quotes in the row text are doubled, while the main
                            ' description and keyword have them removed.
                            frm.TemplateDescription = CType(.Items(row).FindControl("txtDetails"), HtmlTextArea).Value.Replace("'", "''")
                            frm.TemplateMainDesc = txtDesc.Value.Replace("'", "")
                            If txtKeyword.Value.Trim() <> "" Then
                                frm.TemplateKeyWord = txtKeyword.Value.Replace("'", "")
                            Else
                                ' With no keyword typed, uses the first 20 characters of the
                                ' description with spaces removed. "Mild fever since two days"
                                ' gives "Mildfeversincetwoday"; shorter text is kept whole.
                                frm.TemplateKeyWord = Left(frm.TemplateDescription.Replace(" ", ""), 20)
                            End If

                            frm.TemplateDoCode = Request("DoCode")
                            ' The same description, keyword, doctor code and status are copied
                            ' onto every row's DTO.
                            frm.TemplateStatus = cmbStatus.Value

                            lsttemplate.Add(frm)
                        End If
                    Next
                End With

                If lsttemplate.Count > 0 Then
                    If bll.SaveEMRTemplate(lsttemplate) Then
                        ' Locks the description after a successful save. btnClear re-enables it.
                        txtDesc.Disabled = True
                        RunScript("ShowError('Info','Data saved successfully');")
                    Else
                        RunScript("ShowError('Error','Failed to save');")
                    End If
                Else
                    RunScript("ShowError('Warning','Nothing to save. Please enter atleast one detail');")
                End If
                btnClear.Focus()

                ' Returns True whenever no exception occurs, including when SaveEMRTemplate
                ' reports failure or no row had details.
                Return True

            Catch ex As Exception
                Dim objgen As GenFunction
                objgen = New GenFunction
                objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                RunScript("ShowError('Error','Failed to Save Complaint.');", False)
                Return False
            End Try
        Finally
            ' Runs even after the early Return False validations, so the button never stays
            ' disabled.
            RunScript("$('#btSave').removeAttr('disabled');")
        End Try
    End Function

    ''' <summary>
    ''' Registers a client script through ScriptManager so it also runs after UpdatePanel partial
    ''' postbacks. addScriptTag only adds a jQuery document-ready wrapper; the final True argument
    ''' makes ScriptManager emit the script element itself.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' The key combines the time to the second with Rnd's next random number. This keeps
        ' several scripts registered in one request distinct, since ScriptManager ignores a second
        ' block with the same type and key.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)

    End Sub
    ''' <summary>
    ''' Page method called from client script. It looks up "Master" templates matching ItemWord for
    ''' the doctor and returns each as a dictionary with ItemSlno, Desc and Slno keys taken from
    ''' TMC_TYPE, TMC_DESC and TMN_SLNO.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function GetCompaintExamTemplate(ByVal ItemWord As String, ByVal docode As String) As List(Of Dictionary(Of String, String))
        Dim Details As List(Of Dictionary(Of String, String)) = New List(Of Dictionary(Of String, String))
        Dim dt As DataTable = New DataTable()
        Dim dr As DataRow
        Dim bll As EMRItemBLL = New EMRItemBLL()
        Dim dcTemplate As Generic.Dictionary(Of String, String)
        Try
            dt = bll.LoadEmrTemplate(ItemWord, "Master", docode)

            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    dcTemplate = New Dictionary(Of String, String)
                    dcTemplate.Add("ItemSlno", dr("TMC_TYPE").ToString())
                    dcTemplate.Add("Desc", dr("TMC_DESC").ToString())
                    ' TMN_SLNO is converted implicitly to String. A DBNull there throws, and the
                    ' Catch returns the rows gathered so far.
                    dcTemplate.Add("Slno", dr("TMN_SLNO"))
                    Details.Add(dcTemplate)
                Next
            End If

            Return Details

        Catch ex As Exception
            Dim objgen As GenFunction
            objgen = New GenFunction
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On error, the caller gets a partial or empty list with no error indication; the
            ' exception is only logged.
            Return Details

        End Try
    End Function

    ''' <summary>
    ''' Resets the page to a fresh template: it rebinds the default items, unlocks and clears the
    ''' description and keyword, and sets the status back to "Y". Exceptions are logged without any
    ''' client message.
    ''' </summary>
    Protected Sub btnClear_ServerClick(sender As Object, e As EventArgs) Handles btnClear.ServerClick
        Try
            LoadItems()
            txtDesc.Disabled = False
            txtDesc.Value = ""
            txtKeyword.Value = ""
            cmbStatus.Value = "Y"
            txtDesc.Focus()
        Catch ex As Exception
            Dim objgen As GenFunction
            objgen = New GenFunction
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub
End Class
