' Console entry of the iPico reader stand-in (see ReaderStandIn.vb).
' Usage: mono iPicoReader.exe [dataPort=10000] [controlPort=9999]
' Then type a 12-hex tag (chip read), "start" (start signal), any other text (sent as a raw line) or "quit".
Module Program
    Sub Main(ByVal args() As String)
        Dim dataPort As Integer = If(args.Length > 0, CInt(args(0)), 10000)
        Dim controlPort As Integer = If(args.Length > 1, CInt(args(1)), 9999)
        Dim reader As New ReaderStandIn(dataPort, controlPort)
        reader.Start()
        Console.WriteLine("iPico reader stand-in on 127.0.0.1:" & reader.DataPort & " (control " & controlPort & ")")
        Do
            Dim line As String = Console.ReadLine
            If line Is Nothing Then
                ' No console input (started in the background): keep serving.
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
            End If
            line = line.Trim
            If line = "quit" Then Exit Do
            If line = "" Then Continue Do
            If line = "start" Then
                Console.WriteLine(reader.StartSignal)
            ElseIf line.Length = 12 AndAlso System.Text.RegularExpressions.Regex.IsMatch(line, "^[0-9a-fA-F]+$") Then
                Console.WriteLine(reader.ChipRead(line))
            Else
                reader.SendLine(line)
            End If
        Loop
        reader.Stop()
    End Sub
End Module
