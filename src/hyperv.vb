Imports System.Threading
Imports System.IO
Imports System.Reflection
Imports System.Management.HyperV
Public Class hyperv


    Public strLog As String = "Hyper-v.Log"

    Dim strLastErrMsg As String

    Dim strSessionLog As String = ""

    Public strLogFile As String = System.AppDomain.CurrentDomain.BaseDirectory

    Public dt As Object = New DataTable
    Public objDT As New DataTable

    Public Coleccion() As String

    Dim strHVStatus As String = "Ready" 'Ready,Started,Running,Completed,Error
    Dim strHVError As String = ""
    Dim intHVProgress As Integer = 0

    Dim BackupThread As Thread


    Public Property HVStatus() As String
        Get
            HVStatus = strHVStatus
        End Get
        Set(ByVal Value As String)
            strHVStatus = Value
        End Set
    End Property

    Public Property HVError() As String
        Get
            HVError = strHVError
        End Get
        Set(ByVal Value As String)
            strHVError = Value
        End Set
    End Property

    Public Property HVProgress() As Integer
        Get
            HVProgress = intHVProgress
        End Get
        Set(ByVal Value As Integer)
            intHVProgress = Value
        End Set
    End Property

    Public Property SessionLog() As String
        Get
            SessionLog = strSessionLog
        End Get
        Set(ByVal Value As String)
            strSessionLog = Value
        End Set
    End Property

    ''' <summary>
    ''' AppendBS
    ''' </summary>
    ''' <param name="strA"></param>
    ''' <returns>string with backslash at the end</returns>
    ''' <remarks>Adds a backslash at the end of a string.</remarks>
    Public Function AppendBS(ByVal strA As String) As String
        On Error Resume Next
        'Adds a backslash at the end of a string
        If Microsoft.VisualBasic.Right(strA, 1) <> "\" Then
            Return strA & "\"
        Else
            Return strA
        End If
    End Function

    ''' <summary>
    ''' WriteLog
    ''' </summary>
    ''' <param name="strMessage">string with the message to log</param>
    ''' <remarks> Creates a new log file if it does not exists or append info to the log file.</remarks>
    Public Shared Sub WriteLog(ByVal strMessage As String)
        Dim strLogFile As String = System.AppDomain.CurrentDomain.BaseDirectory
        Dim strName As String
        ' One file per day: the date is written as yyyyMMdd digits, so each day's messages go to
        ' BaseDirectory & "Hyper-v" & those digits & ".log".
        strName = strLogFile & "Hyper-v" & Date.Now.ToString("yyyyMMdd") & ".log"
        ' Every failure here is swallowed, so a log write can never throw into the caller,
        ' including the background export thread.
        Try
            Dim fs As FileStream
            Dim objWriter As StreamWriter

            'create log file if it doesn't exists
            If Not File.Exists(strName) Then
                ' Append mode creates the file empty when it is missing; the handle is closed
                ' straight away so the StreamWriter below can open it.
                fs = New FileStream(strName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                Using (fs)

                End Using
                fs.Close()
            End If
            'Add log info
            Dim d As DateTime = DateTime.Now
            ' Each message is also echoed to the console with the same date and time prefix.
            Console.WriteLine(d.ToShortDateString & " " & d.ToLongTimeString & " " & strMessage)
            ' True appends, so earlier entries of the same day are kept.
            objWriter = New StreamWriter(strName, True)
            objWriter.Write(d.ToShortDateString & " " & d.ToLongTimeString & " " & strMessage & System.Environment.NewLine)
            objWriter.Close()
            objWriter = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DynamicDataTable()
        Dim colID As DataColumn = New DataColumn("ID", GetType(Integer))
        Dim colPathName As DataColumn = New DataColumn("PathName", GetType(String))
        Dim colRunning As DataColumn = New DataColumn("Running", GetType(Boolean))
        dt.Columns.Add(colID)
        dt.Columns.Add(colPathName)
        dt.Columns.Add(colRunning)
    End Sub

    ''' <summary>
    ''' IEnumerableToDataTable
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="varlist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IEnumerableToDataTable(Of T)(ByVal varlist As IEnumerable(Of T)) As DataTable
        ' Any error inside is skipped, so a failing row or value is silently left out or left
        ' empty.
        On Error Resume Next
        Dim dtReturn As New DataTable
        ' column names 
        Dim oProps As PropertyInfo() = Nothing
        ' A null list gives an empty table with no columns; an empty list does too.
        If varlist Is Nothing Then Return dtReturn
        For Each rec As T In varlist
            ' Use reflection to get property names, to create table, Only first time, others will follow 
            If oProps Is Nothing Then
                ' Columns come from the runtime type of the first element only; later elements are
                ' filled using those same properties.
                oProps = rec.GetType().GetProperties()
                For Each pi As PropertyInfo In oProps
                    Dim colType As Type = pi.PropertyType
                    ' Nullable(Of T) properties become columns of T, and null values are stored as
                    ' DBNull.
                    If (colType.IsGenericType) AndAlso (colType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))) Then
                        colType = colType.GetGenericArguments()(0)
                    End If
                    dtReturn.Columns.Add(New DataColumn(pi.Name, colType))
                Next
            End If
            Dim dr As DataRow = dtReturn.NewRow()
            For Each pi As PropertyInfo In oProps
                dr(pi.Name) = If(pi.GetValue(rec, Nothing) Is Nothing, DBNull.Value, pi.GetValue(rec, Nothing))
            Next
            dtReturn.Rows.Add(dr)
        Next
        Return dtReturn
    End Function

    ''' <summary>
    ''' GetHypervInstances
    ''' </summary>
    ''' <remarks>Returns a String collection that contains all the Hyper-v instances different than the one the application is running on, or Nothing when they cannot be listed.</remarks>

    Public Function GetHypervInstances() As String()
        ' A new table is made first because DynamicDataTable adds the same three columns again,
        ' and adding a duplicate column name to an existing table throws.
        dt = Nothing
        dt = New DataTable
        If Not dt Is Nothing Then DynamicDataTable()
        Try
            Dim strServer As String = System.Environment.MachineName

            Dim vm As String
            Dim i As Integer = 0
            Using virtualizationService As VirtualSystemManagementService = New VirtualSystemManagementService()
                For Each vm In virtualizationService.GetVmList()
                    ' The VM whose name equals the host's machine name is left out of the list.
                    If Not strServer = vm Then
                        ' IDs start at 1, and Running is always stored as True.
                        dt.Rows.Add(i + 1, vm, True)
                        i = i + 1
                    End If
                Next

            End Using
            ' With no rows this becomes a zero-length array; if an exception occurs, Nothing is
            ' returned.
            ReDim Coleccion(dt.Rows.Count - 1)

            If Not dt Is Nothing And dt.Rows.Count > 0 Then
                For x As Integer = 0 To dt.Rows.Count - 1
                    ' Index 1 is the PathName column, so this is the VM name.
                    Coleccion(x) = dt.Rows(x).ItemArray(1).ToString()
                Next
            End If
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in GetHypervInstances()"
            WriteLog(strLastErrMsg)
            Coleccion = Nothing
        End Try
        Return Coleccion
    End Function

    ''' <summary>
    ''' CreateSnapShot
    ''' </summary>
    ''' <returns>Starts a new thread to create the backup.</returns>
    ''' <remarks> Thread Creation.</remarks>
    Public Function CreateSnapShot(ByVal strHVPath As String, ByVal strTempLocation As String) As Boolean
        Try
            ' The lambda captures both arguments for the new thread; each call replaces the
            ' previous thread reference.
            BackupThread = New Thread(New ThreadStart(Sub() HVBackupThread(strHVPath, strTempLocation)))
            ' As a background thread it does not keep the process alive, so an export still in
            ' progress ends when the process exits.
            BackupThread.IsBackground = True
            ' Set before the thread starts, so a poll right after this call never reads the
            ' previous backup's Completed.
            HVStatus = "Started"
            HVProgress = 0

            BackupThread.Start()

            ' True only means the thread started; the outcome must be read from HVStatus,
            ' HVProgress and HVError.
            Return True
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in CreateSnapShot()"
            WriteLog(strLastErrMsg)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' HVBackupThread
    ''' </summary>
    ''' <param name="strHVPath"></param>
    ''' <param name="strTempLocation"></param>
    ''' <returns></returns>
    ''' <remarks> Call to the function than makes the backup.</remarks>
    Private Function HVBackupThread(ByVal strHVPath As String, ByVal strTempLocation As String) As Boolean
        Try
            ' The Boolean result is not seen by anyone, because a ThreadStart discards it.
            FullSnapshotClone(strHVPath, strTempLocation)
            Return True
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in HVBackupThread()"
            WriteLog(strLastErrMsg)
            Return False
        End Try
    End Function

    Public Sub GetHypervInstances_Old()

        Dim strServer As String = System.Environment.MachineName


        Dim virtualizationService As VirtualSystemManagementService = New VirtualSystemManagementService()

        Try
            Dim vm As String

            For Each vm In virtualizationService.GetVmList()
                If Not strServer = vm Then
                End If
            Next
        Finally

            If Not virtualizationService Is Nothing Then
                virtualizationService.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' FullSnapshotClone
    ''' </summary>
    ''' <param name="HVName">The name of the instance than contains the VM to clone.</param>
    ''' <param name="strClonePath">The location where the clone will be stored.</param>
    ''' <returns>boolean.</returns>
    ''' <remarks>Does a Full VM Snapshot Clone.</remarks>
    Public Function FullSnapshotClone(ByVal HVName As String, ByVal strClonePath As String)
        Dim strNameHV As String = HVName

        Try
            ' Progress moves 0, 10, 20, 30, 80, 90, 100 with status Started, Running, Completed;
            ' on failure status becomes Error, progress drops to 0 and HVError holds the message.
            HVStatus = "Started"
            HVProgress = 0
            Using virtualizationService As VirtualSystemManagementService = New VirtualSystemManagementService()

                HVStatus = "Running"
                HVProgress = 10
                If Not Directory.Exists(strClonePath) Then
                    Directory.CreateDirectory(strClonePath)
                End If


                HVStatus = "Running"
                HVProgress = 20

                If HVName = strNameHV Then
                    HVStatus = "Running"
                    HVProgress = 30

                    virtualizationService.ExportVirtualSystemEx(HVName, strClonePath, "")

                    HVStatus = "Running"
                    HVProgress = 80
                End If


                HVStatus = "Running"
                HVProgress = 90
            End Using

            HVStatus = "Completed"
            HVProgress = 100

            Return True

        Catch ex As Exception
            strLastErrMsg = ex.Message & " in FullSnapshotClone()"
            WriteLog(strLastErrMsg)
            HVStatus = "Error"
            HVProgress = 0
            HVError = strLastErrMsg
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ImportHyperV
    ''' </summary>
    ''' <param name="strClonePath"></param>
    ''' <returns>Hyper-v Instance imported</returns>
    ''' <remarks> Import the Backup to Hyper-v Manager</remarks>

    Public Function ImportHyperV(ByVal strClonePath As String)
        Try
            ' Same status contract as FullSnapshotClone: 0, 30, 80, 100, or Error with progress 0.
            HVStatus = "Started"
            HVProgress = 0
            Using virtualizationService As VirtualSystemManagementService = New VirtualSystemManagementService()

                HVStatus = "Running"
                HVProgress = 30

                ' The import settings are read from the export folder before that same folder is
                ' passed to the import.
                Dim importSettings As Object = virtualizationService.GetVirtualSystemImportSettingData(strClonePath)

                virtualizationService.ImportVirtualSystemEx(strClonePath, importSettings)

                HVStatus = "Running"
                HVProgress = 80

            End Using 'virtualizationService disposed

            HVStatus = "Completed"
            HVProgress = 100

            Return True
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in ImportHyperV()"
            WriteLog(strLastErrMsg)

            HVStatus = "Error"

            HVProgress = 0
            HVError = strLastErrMsg
            Return False
        End Try

    End Function

    ''' <summary>
    ''' GeneratePath
    ''' </summary>
    ''' <param name="HVTempPath"></param>
    ''' <returns></returns>
    ''' <remarks>Generate the path to be used as backupt destination in the Temp Folder.</remarks>
    Public Function GeneratePath(ByVal HVTempPath As String) As String
        Dim strClonePath As String = ""
        Try
            ' The folder name is the current tick count, for example "D:\Temp" gives "D:\Temp\"
            ' followed by an 18-digit number, so repeated backups land in separate folders.
            strClonePath = AppendBS(HVTempPath) & DateTime.Now.Ticks.ToString
        Catch ex As Exception
            ' On failure a fixed name is used, so every such call yields the same folder.
            strClonePath = AppendBS(HVTempPath) & "000001"
        End Try
        Return strClonePath
    End Function

    ''' <summary>
    ''' IsHyperV
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Determine if the Hyper-v is running.</remarks>
    Public Function IsHyperV() As Boolean
        Dim i As Integer = 0
        Try
            Dim vm As String
            Using virtualizationService As VirtualSystemManagementService = New VirtualSystemManagementService()
                For Each vm In virtualizationService.GetVmList()
                    i = i + 1
                Next

            End Using
            ' Unlike GetHypervInstances, a VM named like the host is counted here too.
            If i > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in IsHyperV()"
            WriteLog(strLastErrMsg)
            ' False also covers any failure, so it does not by itself mean that no VMs exist.
            Return False
        End Try
        
    End Function
End Class
