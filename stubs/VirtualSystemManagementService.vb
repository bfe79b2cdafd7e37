' Stand-in for Hyper-V's virtual system management service, which cannot run here.
' The host's VMs are the folders under the directory that HYPERV_VMS names; a folder's name
' is the VM's name and its files are the VM's files.
Imports System.IO

Namespace System.Management.HyperV
    Public Class VirtualSystemManagementService
        Implements IDisposable

        Private ReadOnly strStore As String

        Public Sub New()
            strStore = Environment.GetEnvironmentVariable("HYPERV_VMS")
            If String.IsNullOrEmpty(strStore) OrElse Not Directory.Exists(strStore) Then
                Throw New InvalidOperationException("Hyper-V does not answer: HYPERV_VMS names no folder")
            End If
        End Sub

        Public Function GetVmList() As String()
            Return Directory.GetDirectories(strStore).Select(Function(d) Path.GetFileName(d)).ToArray()
        End Function

        ''' <summary>
        ''' The setting data argument is ignored in this stub, and the copy finishes before the call
        ''' returns, unlike Hyper-V's ExportVirtualSystemEx, whose setting data chooses what is
        ''' exported and which hands back a job to track.
        ''' </summary>
        Public Sub ExportVirtualSystemEx(ByVal strVmName As String, ByVal strExportFolder As String, ByVal strExportSettingData As String)
            Dim strSource As String = Path.Combine(strStore, strVmName)
            If Not Directory.Exists(strSource) Then Throw New ArgumentException("No VM named " & strVmName)
            CopyFolder(strSource, Path.Combine(strExportFolder, strVmName))
        End Sub

        ' The setting data is the name of the VM exported in the import folder.
        Public Function GetVirtualSystemImportSettingData(ByVal strImportFolder As String) As String
            Dim strVms() As String = Directory.GetDirectories(strImportFolder)
            If strVms.Length = 0 Then Throw New ArgumentException("No exported VM in " & strImportFolder)
            Return Path.GetFileName(strVms(0))
        End Function

        Public Sub ImportVirtualSystemEx(ByVal strImportFolder As String, ByVal objImportSettingData As Object)
            Dim strName As String = objImportSettingData
            Dim strTarget As String = Path.Combine(strStore, strName)
            If Directory.Exists(strTarget) Then Throw New InvalidOperationException("A VM named " & strName & " already exists")
            CopyFolder(Path.Combine(strImportFolder, strName), strTarget)
        End Sub

        Private Shared Sub CopyFolder(ByVal strSource As String, ByVal strTarget As String)
            Directory.CreateDirectory(strTarget)
            For Each strFile As String In Directory.GetFiles(strSource)
                File.Copy(strFile, Path.Combine(strTarget, Path.GetFileName(strFile)))
            Next
            For Each strDir As String In Directory.GetDirectories(strSource)
                CopyFolder(strDir, Path.Combine(strTarget, Path.GetFileName(strDir)))
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
