Imports System.IO
Imports System.Data
Imports Xunit

' One class, so the tests that set HYPERV_VMS never run in parallel.
Public Class HypervTests
    ''' <summary>
    ''' xUnit builds a new class instance for each Fact, so every test gets a fresh hyperv, but
    ''' HYPERV_VMS is process-wide, so each test sets or clears it itself.
    ''' </summary>
    Private ReadOnly hv As New JalleLin.hyperv

    ' A folder of VM folders, each holding one disk file, that the stand-in serves as the host's VMs.
    Private Shared Function MakeStore(ParamArray vms() As String) As String
        Dim store As String = Directory.CreateTempSubdirectory().FullName
        For Each vm As String In vms
            Directory.CreateDirectory(Path.Combine(store, vm, "disks"))
            File.WriteAllText(Path.Combine(store, vm, "disks", "disk.vhdx"), "data of " & vm)
        Next
        ' The variable is set last, so a stub built after this call serves this store; stores from
        ' earlier tests stay on disk but are no longer named.
        Environment.SetEnvironmentVariable("HYPERV_VMS", store)
        Return store
    End Function

    Private Shared Function TempFolder() As String
        ' Only a path is made here; the stub's CopyFolder creates the folders through
        ' Directory.CreateDirectory, parents included.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    End Function

    Private Shared Function TodaysLog() As String
        ' The name is "Hyper-v" then the date as yyyyMMdd, appended straight to BaseDirectory,
        ' matching the log that hyperv writes.
        Return AppDomain.CurrentDomain.BaseDirectory & "Hyper-v" & Date.Now.ToString("yyyyMMdd") & ".log"
    End Function

    <Fact>
    Public Sub GetHypervInstancesListsVmsButTheHost()
        ' The machine's own name is planted as a third VM folder, so the expected two names show
        ' that GetHypervInstances drops it, fills dt with one row per VM and keeps the same array
        ' in Coleccion.
        MakeStore("alpha", "beta", Environment.MachineName)
        Dim vms As String() = hv.GetHypervInstances()
        ' Directory.GetDirectories promises no order, so the names are sorted before comparing.
        Array.Sort(vms)
        Assert.Equal({"alpha", "beta"}, vms)
        Assert.Equal(2, hv.dt.Rows.Count)
        Assert.Same(vms, hv.Coleccion)
    End Sub

    <Fact>
    Public Sub IsHyperVAnswersWhenVmsExist()
        MakeStore("alpha")
        Assert.True(hv.IsHyperV())
    End Sub

    <Fact>
    Public Sub IsHyperVIsFalseAndLogsWithoutHyperV()
        File.Delete(TodaysLog())
        ' With no HYPERV_VMS the stub's constructor throws, and IsHyperV must turn that into False
        ' plus a log line naming the method; the log was deleted first so only this run's text is
        ' checked.
        Environment.SetEnvironmentVariable("HYPERV_VMS", Nothing)
        Assert.False(hv.IsHyperV())
        Assert.Contains(" in IsHyperV()", File.ReadAllText(TodaysLog()))
    End Sub

    <Fact>
    Public Sub FullSnapshotCloneExportsTheVm()
        MakeStore("alpha")
        Dim target As String = TempFolder()
        ' FullSnapshotClone is synchronous: status and progress are final on return, and the
        ' export lands in target\alpha with its disks subfolder kept.
        Assert.True(hv.FullSnapshotClone("alpha", target))
        Assert.Equal("Completed", hv.HVStatus)
        Assert.Equal(100, hv.HVProgress)
        Assert.Equal("data of alpha", File.ReadAllText(Path.Combine(target, "alpha", "disks", "disk.vhdx")))
    End Sub

    <Fact>
    Public Sub FullSnapshotCloneOfAnUnknownVmFails()
        MakeStore("alpha")
        ' The stub throws ArgumentException carrying the VM name, which must come back as False,
        ' Error, progress 0 and an HVError that contains "ghost".
        Assert.False(hv.FullSnapshotClone("ghost", TempFolder()))
        Assert.Equal("Error", hv.HVStatus)
        Assert.Equal(0, hv.HVProgress)
        Assert.Contains("ghost", hv.HVError)
    End Sub

    <Fact>
    Public Sub CreateSnapShotBacksUpInTheBackground()
        MakeStore("alpha")
        Dim target As String = TempFolder()
        Assert.True(hv.CreateSnapShot("alpha", target))
        Dim waited As Integer = 0
        ' CreateSnapShot only starts the work, so this polls every 50 ms for up to 10 seconds, 200
        ' polls, letting a hung backup fail the asserts instead of blocking.
        While hv.HVStatus <> "Completed" AndAlso hv.HVStatus <> "Error" AndAlso waited < 10000
            Threading.Thread.Sleep(50)
            waited += 50
        End While
        Assert.Equal("Completed", hv.HVStatus)
        Assert.Equal(100, hv.HVProgress)
        Assert.True(File.Exists(Path.Combine(target, "alpha", "disks", "disk.vhdx")))
        ' A new backup's first poll shows its own status, not the Completed of the one before.
        For k As Integer = 1 To 1000
            ' Forcing Completed before each start checks that CreateSnapShot replaces the status
            ' before it returns, not later in the background; SpinUntil then waits for the ghost
            ' backup to end in Error so that rounds never overlap.
            hv.HVStatus = "Completed"
            hv.CreateSnapShot("ghost", target)
            Assert.NotEqual("Completed", hv.HVStatus)
            Threading.SpinWait.SpinUntil(Function() hv.HVStatus = "Error")
        Next
    End Sub

    <Fact>
    Public Sub ImportHyperVBringsAnExportBack()
        Dim store As String = MakeStore("alpha")
        Dim target As String = TempFolder()
        hv.FullSnapshotClone("alpha", target)
        ' The stub's import refuses a name already in the store, so the VM folder is removed
        ' first; the import reads the VM's name from the first folder of the export.
        Directory.Delete(Path.Combine(store, "alpha"), True)
        Assert.True(hv.ImportHyperV(target))
        Assert.Equal("Completed", hv.HVStatus)
        Assert.Equal("data of alpha", File.ReadAllText(Path.Combine(store, "alpha", "disks", "disk.vhdx")))
    End Sub

    <Fact>
    Public Sub ImportHyperVOfAVmThatExistsFails()
        MakeStore("alpha")
        Dim target As String = TempFolder()
        hv.FullSnapshotClone("alpha", target)
        ' The stub's message says the VM already exists, and the expected text ends with " in
        ' ImportHyperV()", so hyperv appends the method's name.
        Assert.False(hv.ImportHyperV(target))
        Assert.Equal("Error", hv.HVStatus)
        Assert.Equal(0, hv.HVProgress)
        Assert.Contains("already exists in ImportHyperV()", hv.HVError)
    End Sub

    <Fact>
    Public Sub GeneratePathAddsOneBackslashAndATickFolder()
        Dim before As Long = DateTime.Now.Ticks
        Dim withoutBS As String = hv.GeneratePath("D:\Temp")
        Dim withBS As String = hv.GeneratePath("D:\Temp\")
        For Each p As String In {withoutBS, withBS}
            Assert.StartsWith("D:\Temp\", p)
            ' Substring(8) skips "D:\Temp\" so the rest must parse as ticks no earlier than
            ' before, with exactly one backslash whether or not the input had one.
            Assert.True(Long.Parse(p.Substring(8)) >= before)
        Next
    End Sub

    <Fact>
    Public Sub WriteLogAppendsToTheDaysLog()
        Dim message As String = "log check " & Guid.NewGuid().ToString()
        JalleLin.hyperv.WriteLog(message)
        Assert.Contains(message, File.ReadAllText(TodaysLog()))
    End Sub

    Public Class Row
        Public Property Name As String
        Public Property Size As Integer?
    End Class

    <Fact>
    Public Sub IEnumerableToDataTableMakesColumnsAndRows()
        Dim table As DataTable = hv.IEnumerableToDataTable({New Row With {.Name = "alpha", .Size = 4}, New Row With {.Name = "beta"}})
        ' A DataTable column cannot be Nullable, so Integer? maps to Integer and a Nothing value
        ' is stored as DBNull.Value; a Nothing sequence gives a table with no columns.
        Assert.Equal(GetType(Integer), table.Columns("Size").DataType)
        Assert.Equal(Of Object)(4, table.Rows(0)("Size"))
        Assert.Equal(Of Object)("beta", table.Rows(1)("Name"))
        Assert.Equal(Of Object)(DBNull.Value, table.Rows(1)("Size"))
        Assert.Equal(0, hv.IEnumerableToDataTable(Of Row)(Nothing).Columns.Count)
    End Sub
End Class
