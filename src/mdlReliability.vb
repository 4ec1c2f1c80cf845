' Generates monthly reliability reports as Excel workbooks and binds them into Word books for
' every database listed in Deploy.ini. Main walks each database and each OU instance found for it.
' For each OU it loads the report list into ds1 for ReportGeneration, then loads the
' generated-report list for Consolidate_Report. ReportGeneration fills a template workbook from a
' stored procedure's result sets, placed as ReliabilityReports.xml describes, then runs the
' workbook's FinalMacro, records the outcome, saves the file and uploads it with WebClient.
' Consolidate_Report builds Word books from Index.docx and the report documents, and
' ConsolidateWord saves, records and uploads each one. All routines share the module-level
' connection, command, data sets and Office instances, so each relies on values left by the one
' before.
Imports System
Imports Excel = Microsoft.Office.Interop.Excel
Imports word = Microsoft.Office.Interop.Word
Imports ADODB
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.xml
Imports Microsoft.Office.Interop
Imports System.Net
Module mdlReliability

    ''' <summary>
    ''' One connection, command and adapter serve every SQL query in the run. Each routine
    ''' overwrites cmd.CommandText and often its Parameters, and sda.SelectCommand is always this
    ''' same cmd, so a query must set its own text and parameters before filling.
    ''' </summary>
    Dim conn As New SqlConnection
    Dim cmd As New SqlCommand
    Dim sda As New SqlDataAdapter

    ''' <summary>
    ''' ds holds the OU instances of the current database, and ds1 holds whichever report list Main
    ''' loaded for the current OU. SqlDataAdapter.Fill appends rows, so each set is cleared after
    ''' use.
    ''' </summary>
    Dim ds As New DataSet
    Dim ds1 As New DataSet
    Dim ds2 As New DataSet
    ''' <summary>
    ''' Working sets for Consolidate_Report: the book-generation option, the distinct groups, and
    ''' the rows of one group. ds3 below holds the version lookup in ReportGeneration.
    ''' </summary>
    Dim dsSetOption As New DataSet
    Dim dsFltGrp As New DataSet
    Dim dsConsGroup As New DataSet
    ''' <summary>
    ''' Reloaded from ReliabilityReports.xml on each use: once for every report row in
    ''' ReportGeneration, and once in PageIndexing.
    ''' </summary>
    Dim oxmlobj As New xml.XmlDocument
    Dim ds3 As New DataSet

    ''' <summary>
    ''' ADO connection for the report procedures, whose result sets are read one after another with
    ''' NextRecordset and written with Excel's CopyFromRecordset. It is opened and closed inside
    ''' ReportGeneration and PageIndexing.
    ''' </summary>
    Dim AdoConn As New ADODB.Connection
    Dim adoRs As New ADODB.Recordset


    Dim sRead As StreamReader
    ''' <summary>
    ''' Settings from Deploy.ini. DBList becomes the array that Split makes from the
    ''' semicolon-separated database line.
    ''' </summary>
    Dim ServerName, DBname, UserName, Password, Templatepath As String
    Dim DBList As Object
    ''' <summary>
    ''' One Excel instance serves the whole run. exwb always points at the workbook added most
    ''' recently from a template.
    ''' </summary>
    Dim exObj As Excel.Application
    Dim exwb As Excel.Workbook
    ''' <summary>
    ''' Word instance and current book, created in Consolidate_Report and quit at its end.
    ''' </summary>
    Dim wdObj As word.Application
    Dim wdDoc As word.Document

    Dim qrystring, qryReportChk, qryConschk, qryGenPath As String
    ''' <summary>
    ''' Current OU instance id from Main's loop. Consolidate_Report and PageIndexing embed it in
    ''' queries or pass it on.
    ''' </summary>
    Dim sOUInst As Integer
    ''' <summary>
    ''' oGenPath is the output folder: generated workbooks, the .txt deleted before each report, and
    ''' the documents InsertDocument reads all live there. oCurrDatabase names the database being
    ''' processed and prefixes most logged errors.
    ''' </summary>
    Dim oGenPath, oCurrDatabase, DBString As String
    Dim Errtxt As TextWriter
    ''' <summary>
    ''' ErrFlag is set to "N" by Main before Consolidate_Report; consolidation inserts and saves
    ''' only while it is "N".
    ''' </summary>
    Dim ErrMsg, ErrFlag As String

    Dim qrySetOptChk, qryFltGroupChk, qryConsolChk As String
    ''' <summary>
    ''' SetOptn holds the RptBookGen option. "0" groups books by ReportGroup; any other value,
    ''' including "" when no row is found, groups them by fleet. ReportGroup and YearMonth hold the
    ''' current group and are read later by ConsolidateWord and PageIndexing.
    ''' </summary>
    Dim GenRepPathNew, SetOptn, ReportGroup, YearMonth As String
    Dim flag As Integer
    Dim OUINSTANCE, FleetId As String
    Dim RptOrder As Integer
    Dim GetReportName, RptGrp, YrMnt, ReportName As String
    Dim OutputPath As String

    Dim FlagY, j As Integer
    Dim GetDocumentName, FileName As String

    ''' <summary>
    ''' ReportFleet is the fleet of the current group in fleet mode. The other fields hold the
    ''' report row being generated in ReportGeneration.
    ''' </summary>
    Dim ReportFleet, FleetName, Report_Year As String
    Dim Report_Month_Int, sMltcnt As Integer
    Dim Report_Month_Char, Sp_Name, Rpt_Name, Generated_User As String
    Dim xmlFilePath As String
    Dim oReport As XmlNode
    Dim oColumns As XmlNode
    Dim sTemplateName As String
    Dim txtfilepath As String
    Dim qryVersionChk As String
    Dim getVersionNo As String
    Dim ErrorReturn As String
    Dim ReportName1 As String
    Dim qryUpdateFlag As String
    Dim genFilePath As String
    Dim TemRepPath1 As String
    Dim qryCommandText As String
    ''' <summary>
    ''' Layout of one result set as read from a Column element: end column, start row, start column
    ''' and sheet number, plus the range text built from them.
    ''' </summary>
    Dim sNoOfCol, sMulstartRow, sMulstartColumn, SheetVar, rangevar As Object
    Dim vbcom As Object
    ''' <summary>
    ''' FtpPath is joined straight to the file name, so it has to carry its own trailing separator.
    ''' </summary>
    Dim Sfilename, FtpPath, FtpUser, FtpPassword As String

    ''' <summary>
    ''' Processes every database in turn and leaves Excel closed at the end. Until the configuration
    ''' is read, a failure jumps to Main_exit. After that, Resume Next continues past failures and
    ''' Err is checked after the risky steps, with errors going to ErrorLog.txt.
    ''' </summary>
    Sub Main()

        On Error GoTo Main_exit

        ' Deploy.ini is read by line position from the working directory: server, user, password,
        ' database list, template folder, output folder, FTP path, FTP user, FTP password. A missing
        ' line reads as Nothing and trims to "".
        sRead = New StreamReader("Deploy.ini")
        ServerName = Trim(sRead.ReadLine)
        UserName = Trim(sRead.ReadLine)
        Password = Trim(sRead.ReadLine)
        DBname = Trim(sRead.ReadLine)
        Templatepath = Trim(sRead.ReadLine)
        oGenPath = Trim(sRead.ReadLine)
        FtpPath = Trim(sRead.ReadLine)
        FtpUser = Trim(sRead.ReadLine)
        FtpPassword = Trim(sRead.ReadLine)
        sRead.Close()

        ' A trailing ";" yields an empty last entry: "a;b;" splits into "a", "b" and "".
        DBList = Split(DBname, ";")

        ' Excel is started once, before the loop, and reused for every database and report.
        exObj = New Excel.Application

        On Error Resume Next

        For Each DBString In DBList
            ' An empty entry ends the whole list, so with "a;;b" only "a" is processed.
            If DBString = "" Then Exit For

            oCurrDatabase = DBString.ToString
            ' Uses the SQL login from Deploy.ini. The same connection object is reopened for each
            ' database and closed at the end of that database's pass.
            conn.ConnectionString = "Data Source=" + ServerName + ";Initial Catalog=" + DBString & ";User ID=" & UserName & ";Password=" & Password
            conn.Open()

            ' Under Resume Next, a failed Open leaves Err set. Errorlog records it and clears Err,
            ' so the next database starts clean.
            If Err.Description <> "" Then
                ErrMsg = oCurrDatabase & "-" & Err.Description
                Call Errorlog(ErrMsg)
            Else
                'Query for getting the OU Instance for each DB
                qrystring = "SELECT OUInstId FROM depdb..fw_admin_RmSdepUnit WHERE    componentname  = 'BasRA' AND DBNAME = @DBName"
                cmd.CommandType = CommandType.Text
                cmd.CommandText = qrystring
                ' Cleared because the shared command still carries the parameters of the previous
                ' database's or routine's last query.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@DBName", DBString.ToString)
                ' Zero means no time limit; every later query on this command inherits it.
                cmd.CommandTimeout = 0
                cmd.Connection = conn
                sda.SelectCommand = cmd
                sda.Fill(ds)

                If Err.Description <> "" Then
                    ErrMsg = oCurrDatabase & "-" & Err.Description
                    Call Errorlog(ErrMsg)
                Else
                    ' When no OU is registered for this database, the case is logged and the
                    ' database is skipped.
                    If ds.Tables(0).Rows.Count = 0 Then
                        ErrMsg = oCurrDatabase & "-OU - Component(BasRA) - Database(oCurrDatabase) is not done"
                        Call Errorlog(ErrMsg)
                    Else

                        For j = 0 To ds.Tables(0).Rows.Count - 1
                            ' The OU id is converted to Integer. Each OU is handled completely,
                            ' reports and then consolidation, before the next one starts.
                            sOUInst = ds.Tables(0).Rows(j).Item(0)
                            ' The output folder is checked per OU. When it is missing, the OU loop
                            ' stops for this database, but ds is still cleared and the connection
                            ' closed below.
                            If (System.IO.Directory.Exists(oGenPath)) Then
                                ' Query to get the Sheets from OU report table
                                qryReportChk = "SELECT OUINSTANCE,FLEETNAME,REPORT_YEAR,REPORT_MONTH_INT,REPORT_MONTH_CHAR,SP_NAME,LTRIM(RTRIM(REPORT_NAME)),GENERATED_USER FROM " & DBString.ToString & "..BASRA_REPORTNAME_VW WHERE OUINSTANCE=" & sOUInst.ToString
                                ' Only CommandText changes: cmd keeps its connection, type and
                                ' timeout, and sda already points at it. The OU id is joined into
                                ' the text as a number.
                                cmd.CommandText = qryReportChk
                                sda.SelectCommand = cmd
                                sda.Fill(ds1)
                                ' ReportGeneration reads its rows straight from ds1, so it has to
                                ' run before the Clear that follows.
                                If ds1.Tables(0).Rows.Count > 0 Then
                                    If oGenPath <> "" Then
                                        'Fn to generate the reports for each OU and DB
                                        Call ReportGeneration()
                                    End If
                                End If
                                ds1.Clear()
                                ' Query to get the Approval of OU 
                                qryConschk = "SELECT Ouinstance,FleetId,RptOrder,GenReportName,ReportGroup,YearMonth,ReportName FROM " & DBString.ToString & "..BASRA_Generated_ReportList_VW WHERE OUINSTANCE=" & sOUInst.ToString
                                cmd.CommandText = qryConschk
                                ' sda.SelectCommand is still cmd, so setting only the text is
                                ' enough.
                                sda.Fill(ds1)
                                If ds1.Tables(0).Rows.Count > 0 Then
                                    ' Consolidate_Report and PageIndexing have no error handler of
                                    ' their own. An error inside them returns to this loop, where
                                    ' Resume Next carries on after the call.
                                    ErrFlag = "N"
                                    ' Fn to Consolidate the reports based on OU 
                                    Consolidate_Report()
                                End If
                                ' Cleared so the next report list does not mix with these rows.
                                ds1.Clear()

                            Else
                                ErrMsg = "Output path not defined -" & DBString.ToString & "-" & sOUInst.ToString
                                Call Errorlog(ErrMsg)
                                Exit For
                            End If

                        Next
                    End If
                End If
                ' Clearing ds before the next database keeps OU rows from different databases
                ' apart, since Fill appends.
                ds.Clear()
                conn.Close()
            End If
        Next

Main_exit:
        ' Catches a failure from before Resume Next was set, such as a missing Deploy.ini, and any
        ' error still uncleared when the loop ends.
        If Err.Number > 0 Then
            ErrMsg = oCurrDatabase & "-" & Err.Description
            Call Errorlog(ErrMsg)
        End If
        ' Discards the last workbook, unsaved, if Excel still has one open, then ends Excel. Excel
        ' is not started when reading Deploy.ini failed.
        If Not exObj Is Nothing Then
            If exObj.Workbooks.Count > 0 Then exwb.Close(False)
            exObj.Quit()
        End If

    End Sub
    ''' <summary>
    ''' Builds one Excel report per row of ds1 for the current database and OU. A failed XML load or
    ''' procedure call sends the row to Def_NextReport. Later steps carry on past a failure, and
    ''' only the macro, module removal, status update and upload are checked.
    ''' </summary>
    Public Sub ReportGeneration()

        On Error Resume Next
        Dim i As Integer
        ' A separate ADO connection to the same database stays open across all rows and is closed
        ' after the loop. If it cannot open, the method logs the error and returns before touching
        ' any row.
        AdoConn.ConnectionString = "PROVIDER=SQLOLEDB;DATA SOURCE=" & ServerName & ";DATABASE=" & DBString.ToString & ";USER ID= '" & UserName & "';PASSWORD= '" & Password & "'"
        AdoConn.CommandTimeout = 0
        AdoConn.ConnectionTimeout = 0
        AdoConn.Open()
        If Err.Number > 0 Then
            ErrMsg = oCurrDatabase & "-" & Err.Description
            Call Errorlog(ErrMsg)
            GoTo Def_ErrExit

        End If
        exObj.Visible = True
        ' Columns are read by position, in the order of Main's SELECT: OU instance, fleet name,
        ' year, month number, month text, procedure name, trimmed report name, user.
        For i = 0 To ds1.Tables(0).Rows.Count - 1
            OUINSTANCE = ds1.Tables(0).Rows(i).Item(0)
            FleetName = ds1.Tables(0).Rows(i).Item(1)
            Report_Year = ds1.Tables(0).Rows(i).Item(2)
            Report_Month_Int = ds1.Tables(0).Rows(i).Item(3)
            Report_Month_Char = ds1.Tables(0).Rows(i).Item(4)
            Sp_Name = ds1.Tables(0).Rows(i).Item(5)
            Rpt_Name = ds1.Tables(0).Rows(i).Item(6)
            Generated_User = ds1.Tables(0).Rows(i).Item(7)

            ' loading the xml file for each report
            xmlFilePath = Templatepath & "\" & "ReliabilityReports.xml"
            ' A load failure skips only this row; the next row tries the file again.
            oxmlobj.Load(xmlFilePath)
            If Err.Number > 0 Then
                ErrMsg = oCurrDatabase & "- XML file - " & Err.Description
                Call Errorlog(ErrMsg)
                GoTo Def_NextReport
            End If

            ' Fetching the attributes of a report from xml file
            oReport = oxmlobj.SelectSingleNode("/Reports/Report[@Name='" & Rpt_Name & "']")
            sTemplateName = oReport.Attributes.Item(1).Value
            sMltcnt = oReport.Attributes.Item(2).Value
            ' oColumns starts at the first Column child and advances with NextSibling, one step
            ' per result set.
            oColumns = oxmlobj.SelectSingleNode("/Reports/Report[@Name='" & Rpt_Name & "'] /Column")
            TemRepPath1 = Templatepath & "\" & sTemplateName & ".xls"
            ' Workbooks.Add opens a new workbook based on the template file, leaving the file
            ' itself unchanged.
            exwb = exObj.Workbooks.Add(TemRepPath1)
            exObj.Visible = False

            ReportName = Report_Year.ToString & "_" & Report_Month_Char & "_" & FleetName & "_" & sTemplateName & ".xls"

            ' The five ? markers are bound by position to the parameters appended below: OU
            ' instance, user, fleet, month number as text, and year. The values 1, 'service' and
            ' 'ToolGuid' are fixed arguments.
            qryCommandText = "EXEC " & Sp_Name & " 1,?,'service',?,?,?,?,'ToolGuid'"

            Dim adoCmd As New ADODB.Command
            adoCmd.ActiveConnection = AdoConn
            adoCmd.CommandType = ADODB.CommandTypeEnum.adCmdText
            adoCmd.CommandTimeout = 0
            adoCmd.CommandText = qryCommandText
            adoCmd.Parameters.Append(AdoTextParameter(adoCmd, OUINSTANCE))
            adoCmd.Parameters.Append(AdoTextParameter(adoCmd, Generated_User))
            adoCmd.Parameters.Append(AdoTextParameter(adoCmd, FleetName))
            adoCmd.Parameters.Append(AdoTextParameter(adoCmd, CStr(Report_Month_Int)))
            adoCmd.Parameters.Append(AdoTextParameter(adoCmd, Report_Year))

            adoRs = adoCmd.Execute()

            ' On failure, the new workbook is closed unsaved before the row is skipped.
            If Err.Number > 0 Then
                ErrMsg = oCurrDatabase & "- Execution of Report SP - " & Err.Description
                exwb.Close(False)
                Call Errorlog(ErrMsg)
                GoTo Def_NextReport
            End If

            ' Runs one pass per child node of the Report element. Each pass pastes the current
            ' result set, then moves to the next Column and to the procedure's next result set, so
            ' the k-th Column describes the k-th result set.
            For k As Integer = 0 To oReport.ChildNodes.Count - 1

                ' Fetching the attributes of a report column from xml file
                sNoOfCol = oColumns.Attributes.Item(0).Value.ToString
                sMulstartRow = oColumns.Attributes.Item(1).Value.ToString
                sMulstartColumn = oColumns.Attributes.Item(2).Value.ToString
                SheetVar = oColumns.Attributes.Item(3).Value.ToString

                ' Example: start column "B", start row "4" and end column "K" give "B4:K25000".
                rangevar = sMulstartColumn & sMulstartRow & ":" & sNoOfCol & 25000

                ' Converted to an integer so Sheets() picks the sheet by position rather than by a
                ' sheet named "2".
                SheetVar = CInt(SheetVar)

                exwb.Sheets(SheetVar).Range(rangevar).CopyFromRecordset(adoRs)
                oColumns = oColumns.NextSibling
                adoRs = adoRs.NextRecordset
            Next
            adoRs = Nothing

            ' Any earlier .txt for this report in the output folder is removed before the macro
            ' runs.
            txtfilepath = oGenPath & "\" & Report_Year & "_" & Report_Month_Char & "_" & FleetName & "_" & Rpt_Name & ".txt"
            If File.Exists(txtfilepath) Then
                File.Delete(txtfilepath)
            End If

            qryVersionChk = "SELECT ERV_VersionNo FROM " & oCurrDatabase.ToString & "..BasRa_ExeclRpt_Version where ERV_ReportName  = @ReportName"
            cmd.CommandText = qryVersionChk
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ReportName", Rpt_Name)
            sda.SelectCommand = cmd
            sda.Fill(ds3)
            ' Defaults to 1 when the report has no version row; when there are several rows, only
            ' the first is used.
            getVersionNo = 1
            If ds3.Tables(0).Rows.Count > 0 Then
                getVersionNo = ds3.Tables(0).Rows(0).Item(0)
            End If
            ds3.Clear()

            exObj.DisplayAlerts = True
            ' If the macro fails, the error is logged and sent as its return, and the report is
            ' still flagged, saved and uploaded. A Try block cannot stand beside On Error, so Err
            ' is checked instead.
            ErrorReturn = exObj.Run("FinalMacro", oGenPath, getVersionNo, Templatepath)
            If Err.Number > 0 Then
                ErrorReturn = Err.Description
                Call Errorlog(Err.Description)
            End If

            ' Both VBA modules are removed after the macro has run and before the save, so the
            ' saved report does not carry them. Each removal is checked on its own, so the second
            ' is tried even if the first fails.
            vbcom = exObj.Application.VBE.ActiveVBProject.VBComponents
            vbcom.Remove(vbcom.Item("CommonFunction"))
            If Err.Number > 0 Then
                ErrMsg = "Error While Removing the Module Common Function"
                Call Errorlog(ErrMsg)
            End If
            vbcom.Remove(vbcom.Item("Module1"))
            If Err.Number > 0 Then
                ErrMsg = "Error While Removing the Module Module1"
                Call Errorlog(ErrMsg)
            End If

            ' Same name as before the macro. ReportName1 uses the report name instead of the
            ' template name and has no extension.
            ReportName = Report_Year.ToString & "_" & Report_Month_Char & "_" & FleetName & "_" & sTemplateName & ".xls"
            ReportName1 = Report_Year.ToString & "_" & Report_Month_Char & "_" & FleetName & "_" & Rpt_Name

            ' Records the report as generated, together with the macro's return text. An empty
            ' string is sent when the macro returned Nothing.
            qryUpdateFlag = "EXEC Basra_rel_reports_update_sp @OuInstance,@GeneratedUser,1,'service',@FleetName,@MonthChar,@ReportYear,@ReportName,@ReportName1,@ErrorReturn"
            cmd.CommandText = qryUpdateFlag
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@OuInstance", OUINSTANCE.ToString)
            cmd.Parameters.AddWithValue("@GeneratedUser", Generated_User)
            cmd.Parameters.AddWithValue("@FleetName", FleetName)
            cmd.Parameters.AddWithValue("@MonthChar", Report_Month_Char)
            cmd.Parameters.AddWithValue("@ReportYear", Report_Year.ToString)
            cmd.Parameters.AddWithValue("@ReportName", ReportName)
            cmd.Parameters.AddWithValue("@ReportName1", ReportName1)
            cmd.Parameters.AddWithValue("@ErrorReturn", If(ErrorReturn, ""))
            cmd.ExecuteNonQuery()
            If Err.Number > 0 Then
                ErrMsg = oCurrDatabase & "-Error occurred while updating the Status flag"
                Call Errorlog(ErrMsg)
            End If

            ' The file is named like ReportName. An older file of that name is deleted first,
            ' since alerts are on and SaveAs would otherwise ask before overwriting.
            genFilePath = oGenPath & "\" & Report_Year.ToString & "_" & Report_Month_Char & "_" & FleetName & "_" & sTemplateName & ".xls"
            ' 'If output file exists then delete
            If File.Exists(genFilePath) Then
                File.Delete(genFilePath)
            End If
            ' xlWorkbookNormal writes the legacy .xls format, matching the extension.
            exwb.SaveAs(genFilePath, Excel.XlFileFormat.xlWorkbookNormal)
            exwb.Close()
            Sfilename = Report_Year.ToString & "_" & Report_Month_Char & "_" & FleetName & "_" & sTemplateName & ".xls"

            ' Uploads the saved file to FtpPath plus its file name. A failed upload is logged and
            ' the next row follows.
            Dim ftpClient As New System.Net.WebClient
            With ftpClient
                .Credentials = New System.Net.NetworkCredential(FtpUser, FtpPassword)
                .UploadFile(FtpPath & Sfilename, genFilePath)
            End With
            If Err.Number > 0 Then
                Call Errorlog(Err.Description)
            End If
Def_NextReport:
        Next
        ' Closed only after the loop. Def_ErrExit sits below it because on that path the
        ' connection never opened.
        AdoConn.Close()
Def_ErrExit:

    End Sub
    ''' <summary>
    ''' Binds the current OU's generated report documents into Word books. The RptBookGen option
    ''' picks the grouping: "0" gives one book per report group and month, anything else one book
    ''' per fleet and month. For each group, PageIndexing first builds the index workbook. A fresh
    ''' document then receives Index.docx and each report document in RptOrder, and ConsolidateWord
    ''' finishes it.
    ''' </summary>
    Sub Consolidate_Report()

        Dim i, j, x, y As Integer

        wdObj = New word.Application()
        GenRepPathNew = Templatepath & "\Consolidation_Template.doc"
        ' wdDoc is reassigned to a new document for every group, and only the document it last
        ' refers to is closed at the end.
        wdDoc = wdObj.Documents.Add(GenRepPathNew)

        'Found the option for BOOK_CON
        qrySetOptChk = "SELECT setoptdtl_value FROM basra_set_option_dtl,basra_set_option_param_values WHERE SetOpt_Metadata_type    =   'AnaOpt' AND SetOpt_paramcode    =   'RptBookGen' AND setoptdtl_ouinstance    =  " & sOUInst & " AND SetOptdtl_OptKeyCode    =   SetOpt_OptKeyCode AND setoptdtl_status    =   'D' "

        ' Only option rows with status 'D' for this OU are selected; the first value found decides
        ' the mode.
        cmd.CommandText = qrySetOptChk
        sda.SelectCommand = cmd
        sda.Fill(dsSetOption)
        SetOptn = ""
        If dsSetOption.Tables(0).Rows.Count > 0 Then
            SetOptn = dsSetOption.Tables(0).Rows(0).Item(0).ToString
        End If
        ' Fill appends, so the next OU would otherwise read this OU's row.
        dsSetOption.Clear()
        If SetOptn = "0" Then

            ' Distinct group and month pairs from the view in the connection's current database,
            ' with no OU filter. Groups with no rows for this OU produce no book.
            qryFltGroupChk = "SELECT distinct ReportGroup, YearMonth FROM BASRA_Generated_ReportList_VW"
            cmd.CommandText = qryFltGroupChk
            sda.SelectCommand = cmd
            sda.Fill(dsFltGrp)

            For i = 0 To dsFltGrp.Tables(0).Rows.Count - 1
                ReportGroup = dsFltGrp.Tables(0).Rows(i).Item(0).ToString
                YearMonth = dsFltGrp.Tables(0).Rows(i).Item(1).ToString
                flag = 0
                ' Rows come ordered by fleet and then RptOrder, which sets the order in which
                ' documents enter the book.
                qryConsolChk = "SELECT Ouinstance, FleetId, RptOrder, LTRIM(RTRIM(GenReportName)), ReportGroup, YearMonth, LTRIM(RTRIM(ReportName))  FROM " & oCurrDatabase.ToString & "..BASRA_Generated_ReportList_VW Where Ouinstance = " & sOUInst & " AND ReportGroup    = @ReportGroup AND YearMonth    =  @YearMonth Order by Ouinstance, FleetId, RptOrder "

                cmd.CommandText = qryConsolChk
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ReportGroup", ReportGroup)
                cmd.Parameters.AddWithValue("@YearMonth", YearMonth)
                cmd.CommandTimeout = 0
                sda.SelectCommand = cmd
                sda.Fill(dsConsGroup)

                '''insert a Page numbers
                Call PageIndexing()
                ' PageIndexing has just saved the index workbook for this group. The new document
                ' becomes the active one, and InsertDocument writes at Word's selection in it.
                wdDoc = wdObj.Documents.Add(GenRepPathNew)
                ' FlagY turns 1 once the first row has put Index.docx into the book. It stays 0
                ' for a group with no rows, and then no book is saved.
                FlagY = 0
                For j = 0 To dsConsGroup.Tables(0).Rows.Count - 1
                    If FlagY = 0 Then
                        GetDocumentName = "Index.docx"
                        Call InsertDocument(GetDocumentName)
                        FlagY = 1
                    End If

                    OUINSTANCE = dsConsGroup.Tables(0).Rows(j)(0).ToString
                    FleetId = dsConsGroup.Tables(0).Rows(j)(1).ToString
                    RptOrder = dsConsGroup.Tables(0).Rows(j)(2).ToString
                    GetReportName = dsConsGroup.Tables(0).Rows(j)(3).ToString
                    RptGrp = dsConsGroup.Tables(0).Rows(j)(4).ToString
                    YrMnt = dsConsGroup.Tables(0).Rows(j)(5).ToString
                    ReportName = dsConsGroup.Tables(0).Rows(j)(6).ToString

                    If ReportGroup = RptGrp And YearMonth = YrMnt Then
                        If ErrFlag = "N" Then
                            ' Example: YearMonth "M1", fleet "F2" and report "R" read M1_F2_R.docx
                            ' from the output folder.
                            GetDocumentName = YrMnt & "_" & FleetId & "_" & ReportName & ".docx"
                            Call InsertDocument(GetDocumentName)
                        Else
                            GoTo Def_Nextyexit
                        End If
                    End If
                Next
                ' The book is saved as <YearMonth>_<ReportGroup>.Doc, and only when the group has
                ' rows for this OU.
                FileName = YearMonth & "_" & ReportGroup
                OutputPath = oGenPath
                If ErrFlag = "N" And FlagY = 1 Then
                    Call ConsolidateWord(OutputPath, FileName)
                Else
                    GoTo Def_Nextyexit
                End If
                ' Fill appends, so the group's rows are cleared before the next group is filled.
                dsConsGroup.Clear()

Def_Nextyexit:
            Next
            dsFltGrp.Clear()
        Else
            ' Fleet mode follows the same steps with FleetId in place of ReportGroup. ReportFleet
            ' carries the fleet to PageIndexing and ConsolidateWord.
            Dim dsFltrGrp1 As New DataSet
            Dim sqlreport As String

            ' Distinct fleet and month pairs, again without an OU filter.
            sqlreport = "select distinct FleetId, YearMonth from BASRA_Generated_ReportList_VW"
            cmd.CommandText = sqlreport
            cmd.CommandType = CommandType.Text
            sda.SelectCommand = cmd
            sda.Fill(dsFltrGrp1)

            For x = 0 To dsFltrGrp1.Tables(0).Rows.Count - 1
                ReportFleet = dsFltrGrp1.Tables(0).Rows(x).Item(0).ToString
                YearMonth = dsFltrGrp1.Tables(0).Rows(x).Item(1).ToString
                flag = 0
                qryConsolChk = "SELECT Ouinstance, FleetId, RptOrder, LTRIM(RTRIM(GenReportName)), ReportGroup, YearMonth, LTRIM(RTRIM(ReportName))  FROM " & oCurrDatabase.ToString & "..BASRA_Generated_ReportList_VW Where Ouinstance = " & sOUInst & " AND FleetId    = @ReportFleet AND YearMonth    =  @YearMonth Order by Ouinstance, FleetId, RptOrder "

                cmd.CommandText = qryConsolChk
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ReportFleet", ReportFleet)
                cmd.Parameters.AddWithValue("@YearMonth", YearMonth)
                cmd.CommandTimeout = 0
                sda.SelectCommand = cmd
                sda.Fill(dsConsGroup)

                '''insert a Page numbers
                Call PageIndexing()
                wdDoc = wdObj.Documents.Add(GenRepPathNew)

                FlagY = 0
                For y = 0 To dsConsGroup.Tables(0).Rows.Count - 1
                    If FlagY = 0 Then
                        GetDocumentName = "Index.docx"
                        Call InsertDocument(GetDocumentName)
                        FlagY = 1
                    End If

                    OUINSTANCE = dsConsGroup.Tables(0).Rows(y)(0).ToString
                    FleetId = dsConsGroup.Tables(0).Rows(y)(1).ToString
                    RptOrder = dsConsGroup.Tables(0).Rows(y)(2).ToString
                    GetReportName = dsConsGroup.Tables(0).Rows(y)(3).ToString
                    YrMnt = dsConsGroup.Tables(0).Rows(y).Item(5).ToString
                    ReportName = dsConsGroup.Tables(0).Rows(y).Item(6).ToString

                    If ReportFleet = FleetId And YearMonth = YrMnt Then
                        If ErrFlag = "N" Then
                            GetDocumentName = YrMnt & "_" & FleetId & "_" & ReportName & ".docx"
                            Call InsertDocument(GetDocumentName)
                        Else
                            GoTo Def_Nextyexit1
                        End If
                    End If
                Next
                ' The book is named <YearMonth>_<FleetId>. ConsolidateWord records it under
                ' ReportFleet, which equals FleetId for every row of this group. It is made only
                ' when the fleet has rows for this OU.
                FileName = YrMnt & "_" & FleetId
                OutputPath = oGenPath.ToString
                If ErrFlag = "N" And FlagY = 1 Then
                    Call ConsolidateWord(OutputPath, FileName)
                Else
                    GoTo Def_Nextyexit1
                End If
                dsConsGroup.Clear()
Def_Nextyexit1:
            Next
            dsFltrGrp1.Clear()

        End If
        ' Closes the document wdDoc last refers to, then quits Word.
        wdDoc.Close()
        wdObj.Quit()


    End Sub

    ''' <summary>
    ''' Appends the message and the current time to ErrorLog.txt in the working directory, opening
    ''' and closing the file on each call. It also clears Err, which the Resume Next callers depend
    ''' on so an error already logged does not trip their next check.
    ''' </summary>
    Sub Errorlog(ByVal ErrMsg As String)
        Errtxt = File.AppendText("ErrorLog.txt")
        Errtxt.WriteLine(ErrMsg & "---" & Now())
        Errtxt.Close()
        Err.Clear()
        ErrMsg = ""
    End Sub
    ''' <summary>
    ''' Inserts a document from the output folder at Word's selection and follows it with a page
    ''' break, so each document starts on a new page. A missing or unreadable file is logged, and
    ''' the book goes on without it.
    ''' </summary>
    Sub InsertDocument(ByRef GetDocumentName As String)

        Dim sFileName As String
        Dim iSheetNo As Integer

        Try
            sFileName = oGenPath.ToString & "\" & GetDocumentName 'filename.docx
            wdObj.Selection.InsertFile(sFileName, "", False, False, False)
            iSheetNo = wdObj.Selection.Information(word.WdInformation.wdActiveEndPageNumber)
            wdObj.Selection.InsertBreak(word.WdBreakType.wdPageBreak)

        Catch ex As Exception
            Call Errorlog(ex.Message)
            GoTo Def_Dump_Err
        End Try
Def_Dump_Err:

    End Sub
    ''' <summary>
    ''' Finishes the active Word document as a book: it adds a footer with the time and page
    ''' numbers, saves it as &lt;FileName&gt;.Doc in OutputPath, records it through
    ''' Basra_Rel_Con_Update_Sp and uploads it. Any failure is logged and ends the method; an upload
    ''' failure is caught and logged by the inner Try.
    ''' </summary>
    Sub ConsolidateWord(ByRef OutputPath As String, ByVal FileName As String)

        Dim Strfile As String

        Try


            ' Only section 1's primary footer gets the time text and right-aligned page numbers,
            ' with a number on the first page too.
            With wdObj.ActiveDocument.Sections(1)
                .Footers(word.WdHeaderFooterIndex.wdHeaderFooterPrimary).Range.Text = Now()
                .Footers(word.WdHeaderFooterIndex.wdHeaderFooterPrimary).PageNumbers.Add(word.WdPageNumberAlignment.wdAlignPageNumberRight, True)
            End With

            ' Moves to the end, up one line, and deletes one word unit. The last thing inserted
            ' was the page break that InsertDocument adds after each file.
            wdObj.Selection.EndKey(word.WdUnits.wdStory)
            wdObj.Selection.MoveUp(word.WdUnits.wdLine, 1)
            wdObj.Selection.Delete(word.WdUnits.wdWord, 1)
            wdDoc.SaveAs(OutputPath & "\" & FileName & ".Doc")
            cmd.CommandType = CommandType.Text
            ' The literal '%' fills the grouping that is not in use: group mode passes it for the
            ' fleet, fleet mode for the group. Strfile is the saved book's name as the procedure
            ' records it.
            If SetOptn = "0" Then
                'Call User Procedure for Update the Path and Status
                Strfile = YearMonth & "_" & ReportGroup & ".Doc"
                cmd.CommandText = "exec Basra_Rel_Con_Update_Sp @OuInstance,1,'%',@ReportGroup,@YearMonth,@FileName"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@OuInstance", OUINSTANCE)
                cmd.Parameters.AddWithValue("@ReportGroup", ReportGroup)
                cmd.Parameters.AddWithValue("@YearMonth", YearMonth)
                cmd.Parameters.AddWithValue("@FileName", Strfile)
            Else
                Strfile = YearMonth & "_" & ReportFleet & ".Doc"
                cmd.CommandText = "exec Basra_Rel_Con_Update_Sp @OuInstance,1,@ReportFleet,'%',@YearMonth,@FileName"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@OuInstance", OUINSTANCE)
                cmd.Parameters.AddWithValue("@ReportFleet", ReportFleet)
                cmd.Parameters.AddWithValue("@YearMonth", YearMonth)
                cmd.Parameters.AddWithValue("@FileName", Strfile)
            End If

            cmd.ExecuteNonQuery()
            ' Uploads the book just saved, under the same file name.
            Sfilename = FileName & ".Doc"
            genFilePath = OutputPath & "\" & FileName & ".Doc"
            Dim ftpClient As New System.Net.WebClient
            Try
                With ftpClient
                    .Credentials = New System.Net.NetworkCredential(FtpUser, FtpPassword)
                    .UploadFile(FtpPath & Sfilename, genFilePath)
                End With
            Catch ex As Exception
                Call Errorlog(ex.Message)
            End Try

        Catch ex As Exception
            Call Errorlog(ex.Message)
            GoTo Def_Dump_Err
        End Try
Def_Dump_Err:

    End Sub
    Sub DocumentDelete()

        Dim docdelpath As String
        Dim j As Integer

        For j = 0 To dsConsGroup.Tables(0).Rows.Count - 1

            OUINSTANCE = dsConsGroup.Tables(0).Rows(j)(0).ToString
            FleetId = dsConsGroup.Tables(0).Rows(j)(1).ToString
            RptOrder = dsConsGroup.Tables(0).Rows(j)(2).ToString
            GetReportName = dsConsGroup.Tables(0).Rows(j)(3).ToString
            RptGrp = dsConsGroup.Tables(0).Rows(j)(4).ToString
            YrMnt = dsConsGroup.Tables(0).Rows(j)(5).ToString
            ReportName = dsConsGroup.Tables(0).Rows(j)(6).ToString

            GetDocumentName = YrMnt & "_" & FleetId & "_" & ReportName & ".doc"
            docdelpath = oGenPath.ToString & "\" & GetDocumentName
            If (System.IO.File.Exists(docdelpath)) Then

            End If

        Next


    End Sub
    ''' <summary>
    ''' Builds the index workbook for the current group. It runs BASRA_ReportIndx_Sp with the OU,
    ''' mode and group values, pastes the result sets into the Report Index template, runs
    ''' FinalMacro and saves the result to the output folder. It has no error handler, so a failure
    ''' returns through Consolidate_Report to Main.
    ''' </summary>
    Sub PageIndexing()

        ' Generating the Report Index file 
        AdoConn.ConnectionString = "PROVIDER=SQLOLEDB;DATA SOURCE=" & ServerName & ";DATABASE=" & oCurrDatabase.ToString & ";USER ID= '" & UserName & "';PASSWORD= '" & Password & "'"
        AdoConn.CommandTimeout = 0
        AdoConn.ConnectionTimeout = 0
        AdoConn.Open()

        Dim xmlFilePath1 As String
        xmlFilePath1 = Templatepath & "\" & "ReliabilityReports.xml"
        oxmlobj.Load(xmlFilePath1)

        Rpt_Name = "Report Index"

        oReport = oxmlobj.SelectSingleNode("/Reports/Report[@Name='" & Rpt_Name & "']")
        sTemplateName = oReport.Attributes.Item(1).Value.ToString
        sMltcnt = oReport.Attributes.Item(2).Value.ToString

        oColumns = oxmlobj.SelectSingleNode("/Reports/Report[@Name='" & Rpt_Name & "']/Column")
        TemRepPath1 = Templatepath & "\" & sTemplateName & ".xls"
        exwb = exObj.Workbooks.Add(TemRepPath1)
        exObj.Visible = False

        Sp_Name = "BASRA_ReportIndx_Sp"

        ReportName = sTemplateName & ".xls"

        ' Five ? markers are bound by position: OU instance as a 4-byte integer, then SetOptn,
        ' ReportFleet, ReportGroup and YearMonth. Both grouping values are sent in either mode,
        ' and one never set goes as "".
        qryCommandText = "exec " & Sp_Name & " 1,?,?,?,?,?"

        Dim adoCmd As New ADODB.Command
        adoCmd.ActiveConnection = AdoConn
        adoCmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        adoCmd.CommandTimeout = 0
        adoCmd.CommandText = qryCommandText
        adoCmd.Parameters.Append(adoCmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, sOUInst))
        adoCmd.Parameters.Append(AdoTextParameter(adoCmd, SetOptn))
        adoCmd.Parameters.Append(AdoTextParameter(adoCmd, ReportFleet))
        adoCmd.Parameters.Append(AdoTextParameter(adoCmd, ReportGroup))
        adoCmd.Parameters.Append(AdoTextParameter(adoCmd, YearMonth))

        adoRs = adoCmd.Execute()

        ' Pairs Column elements with result sets as ReportGeneration does, but every block is
        ' written to the sheet named Sheet1.
        For k As Integer = 0 To oReport.ChildNodes.Count - 1

            sNoOfCol = oColumns.Attributes.Item(0).Value.ToString
            sMulstartRow = oColumns.Attributes.Item(1).Value.ToString
            sMulstartColumn = oColumns.Attributes.Item(2).Value.ToString

            SheetVar = oColumns.Attributes.Item(3).Value.ToString

            rangevar = sMulstartColumn & sMulstartRow & ":" & sNoOfCol & 25000
            exwb.Sheets("Sheet1").Range(rangevar).CopyFromRecordset(adoRs)
            oColumns = oColumns.NextSibling
            adoRs = adoRs.NextRecordset
        Next
        adoRs = Nothing

        AdoConn.Close()

        exObj.Application.DisplayAlerts = False
        ' Here FinalMacro gets two arguments, the output folder and the template folder. Each
        ' single quote in its return text is then doubled.
        ErrorReturn = exObj.Run("FinalMacro", oGenPath, Templatepath)
        ErrorReturn = Replace(ErrorReturn, "'", "''")
        Dim genFilePath1 As String
        genFilePath1 = oGenPath.ToString & "\" & "Generated_" & sTemplateName & ".xls"
        ' 'If output file exists then delete
        If File.Exists(genFilePath1) Then
            File.Delete(genFilePath1)
        End If
        ' Saves the active workbook, the index just filled, as Generated_<template>.xls in Excel's
        ' default format, then closes every open workbook.
        exObj.ActiveWorkbook.SaveAs(genFilePath1)
        exObj.Workbooks.Close()
    End Sub
    ''' <summary>
    ''' Makes a positional adVarChar input parameter sized to its text, turning Nothing into "". The
    ''' size is kept at least 1, since ADO needs a non-zero size for variable-length parameters:
    ''' "F12" gets size 3, and "" gets size 1.
    ''' </summary>
    Private Function AdoTextParameter(ByVal adoCmd As ADODB.Command, ByVal value As String) As ADODB.Parameter
        Dim text As String = If(value, "")
        Return adoCmd.CreateParameter("", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(text)), text)
    End Function
End Module
