' Exports one patient's database rows into ADO XML files under a new folder. Run checks the PID,
' asks the user to pick the setup file, reads connection settings and the target folder from it,
' and opens the module-level connection through a UDL file. It then names a subfolder after the
' server's current time and saves each table's rows for that patient into it. Consultation-linked
' tables are filtered through a session temp table of the patient's consultation IDs. The globals
' adoc, adocs and udlcs are filled and used only by Run.
Imports ADODB
Imports Common

Module patient2xml
#Region "Members"
    Public SOFTWAREVERSION As String = "1.0.0"

    Public Sub Run(ByRef frm As Form, pid As String)
        Dim medfasop As String

        Const MEDFASOPNAME = "MEDFASOP.Data.txt"

        pid = pid.Trim
        ' A blank or non-numeric entry stops the run before any dialog opens or the database is
        ' touched.
        If Not IsNumeric(pid) Then
            MsgBox("PID not numeric")
            Exit Sub
        End If
        ' An empty result means the dialog was cancelled or failed, so nothing is read or written.
        medfasop = GetMEDFASOP(MEDFASOPNAME)
        If medfasop = "" Then
            MsgBox(MEDFASOPNAME & " not selected")
            Exit Sub
        End If

        Dim stp As New Common.SetupFile
        stp.Init(medfasop)
        stp.GetValue("SQLCONN", adocs)
        stp.GetValue("UDLCONN", udlcs)
        Dim dst As String : stp.GetValue("DBTEMP", dst)

        If Not Common.File.IsPath(dst) Then Common.Various.ABEND("Target=" & dst & " not found")

        Dim rs As New ADODB.Recordset
        Dim crn As DateTime

#Region "Folder creation"
        Try
            adoc.Open("File Name=" & udlcs & ";")
            ' The folder name comes from the database server's clock rather than the local
            ' machine's clock.
            rs.Open("SELECT GETDATE() AS currdt", adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            crn = rs.Fields("currdt").Value
            rs.Close()

            ' The stamp goes down to the second, so each run gets a folder of its own.
            dst = dst & "\Extract-" & crn.Year & Common.Various.LZ(2, crn.Month) & Common.Various.LZ(2, crn.Day) & "-" & Common.Various.LZ(2, crn.Hour) & Common.Various.LZ(2, crn.Minute) & Common.Various.LZ(2, crn.Second) & "\"
            Dim ditr As New IO.DirectoryInfo(dst)
            ' An existing folder is reused as it is.
            If Not ditr.Exists Then ditr.Create()
        Catch ex As Exception
            MsgBox("Abnormal end" & Common.Various.NEWLINE & Err.Description)
            ' Open itself may be what failed, so the connection is closed only if it reached the
            ' open state.
            If adoc.State = ObjectStateEnum.adStateOpen Then adoc.Close()
            Exit Sub
        End Try
#End Region

#Region "XML Generation"
        Dim sql As String
        Try
            ' Each export follows the same open, save, close cycle, because the single recordset
            ' must be closed before it can be opened again. The file is named after its table.
            sql = "SELECT * FROM T_Patient WHERE PID = " & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_Patient.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_Family WHERE PID = " & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_Family.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_CaseHistoryText WHERE PID =" & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_CaseHistoryText.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_Vaccination WHERE PID = " & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_Vaccination.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_PatientAddition WHERE PID = " & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_PatientAddition.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_TreatmentTime WHERE PID = " & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_TreatmentTime.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_Consultation WHERE PID = " & pid
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_Consultation.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            ' Names the single column of the temp table created below.
            Const CONSID = "CID"
            ' A # table belongs to this connection alone, so runs of other sessions don't meet it.
            ' Closing adoc in Finally drops it.
            adoc.Execute("CREATE TABLE #ULCID (" & CONSID & " BIGINT)")
            adoc.Execute("CREATE INDEX IXCID ON #ULCID (" & CONSID & ")")
            ' Collects this patient's consultation IDs once, so the three exports that follow can
            ' filter by CID without repeating the join.
            adoc.Execute("INSERT INTO #ULCID SELECT CID FROM T_Consultation WHERE PID = " & pid)

            sql = "SELECT * FROM T_Medicament WHERE CID IN (SELECT CID FROM #ULCID)"
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_Medicament.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_ConsultationText WHERE CID IN (SELECT CID FROM #ULCID)"
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_ConsultationText.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            sql = "SELECT * FROM T_ConsultationLink WHERE CID IN (SELECT CID FROM #ULCID)"
            rs.Open(sql, adoc, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            rs.Save(dst & "T_ConsultationLink.xml", PersistFormatEnum.adPersistXML)
            rs.Close()

            ' Reached only when every table was saved, and shows the folder that holds the files.
            MsgBox("Target=" & dst)
        Catch ex As Exception
            MsgBox("Abnormal end" & Common.Various.NEWLINE & Err.Description)
        Finally
            adoc.Close()
            frm.Cursor = Cursors.Arrow
        End Try
#End Region

    End Sub
#End Region

#Region "Utility"
    ''' <summary>
    ''' Lets the user pick a file whose filter matches only the given file name. Returns its full
    ''' path, or an empty string when the dialog is cancelled or throws.
    ''' </summary>
    Private Function GetMEDFASOP(dd As String) As String
        Dim ret As String

        Try
            Dim opf As New OpenFileDialog

            ret = ""
            opf.FileName = ""
            opf.Multiselect = False
            opf.Filter = dd & " | " & dd
            opf.FilterIndex = 0
            If opf.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' The loop leaves ret holding the last selected name, and with Multiselect off
                ' that is the one chosen file.
                For Each ret In opf.FileNames : Next
            End If
            opf.Dispose()
        Catch ex As Exception
            ret = ""
        End Try
        Return ret
    End Function
#End Region

#Region "Globals"
    ''' <summary>
    ''' Shared connection that Run opens through the UDL file and closes in its Finally block.
    ''' </summary>
    Public adoc As New ADODB.Connection
    Public adocs As String
    ''' <summary>
    ''' Path of the UDL file read from the UDLCONN setting, which supplies the connection string for
    ''' adoc.
    ''' </summary>
    Public udlcs As String
#End Region

End Module
