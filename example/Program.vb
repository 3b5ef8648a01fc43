' The frame's part of starting and closing the example DTM, as a user runs it (licence check in force).
Imports MIDETRA.DTM.DeviceDTM.Business

''' <summary>
''' Starts the example DTM with its assembly's folder as installation path, then makes the frame's
''' calls in order: Environment with a device name and the frame, InitNew without stored data, and
''' ReleaseEnvironment, printing each result. The frame's logged errors follow, with continuation
''' lines indented; Main returns 0 whatever the results.
''' </summary>
Module Program

    Function Main() As Integer
        Dim installationPath As String = System.IO.Path.GetDirectoryName(GetType(CExampleDtm).Assembly.Location)
        Dim frame As New FrameStandIn.CFrame()

        Dim context As New CDtmContext()
        Dim dtm As New CExampleDtm(context, installationPath)

        Dim fdtDtm As Jigfdt.Fdt100.IDtm = dtm
        Console.WriteLine("Environment: " & fdtDtm.Environment("ExampleDevice1", frame))
        Dim initialized As Boolean = fdtDtm.InitNew(String.Empty)
        Console.WriteLine("InitNew: " & initialized & If(initialized, "", " (data model refused)"))
        Console.WriteLine("ReleaseEnvironment: " & fdtDtm.ReleaseEnvironment())

        Console.WriteLine("Frame error log (" & frame.ErrorLog.Count & "):")
        For Each message As String In frame.ErrorLog
            Console.WriteLine("  " & message.Replace(Environment.NewLine, Environment.NewLine & "  "))
        Next
        Return 0
    End Function

End Module
