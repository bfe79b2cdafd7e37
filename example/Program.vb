' Backs up each VM of the host into a fresh folder under the backup folder given as the one argument.
Module Program
    Sub Main(ByVal args As String())
        Dim hv As New JalleLin.hyperv
        If Not hv.IsHyperV() Then
            Console.WriteLine("Hyper-V does not answer on this machine.")
            Return
        End If
        For Each vm As String In hv.GetHypervInstances()
            Dim strFolder As String = hv.GeneratePath(args(0))
            hv.CreateSnapShot(vm, strFolder)
            Do
                Threading.Thread.Sleep(100)
                Console.WriteLine(vm & ": " & hv.HVStatus & " " & hv.HVProgress & "%")
            Loop Until hv.HVStatus = "Completed" OrElse hv.HVStatus = "Error"
            Console.WriteLine(vm & ": " & If(hv.HVStatus = "Completed", "backed up in " & strFolder, hv.HVError))
        Next
    End Sub
End Module
