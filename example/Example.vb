' The control's example: puts ABCom on a form, opens its port, writes the values given on the
' command line to the address given there, reads them back and prints both.
' Usage: ABComExample.exe N7:0 12 -34 56
Module Example

    Sub Main(ByVal args() As String)
        Dim Count As Short = CShort(args.Length - 1)
        Dim Written(Count) As Double
        Dim ReadBack(Count) As Double
        Dim i As Integer
        For i = 1 To Count
            Written(i) = Val(args(i))
        Next
        Console.WriteLine("wrote " & args(0) & ": " & String.Join(" ", args, 1, Count))

        Dim Host As New Form
        Dim Com As New ABCom
        Host.Controls.Add(Com)
        Host.Show()
        Com.PortOpen = True
        ' WritePLC doubles its count argument for floats, so it gets a copy of Count.
        Com.WritePLC(args(0), Written, (Count))
        Dim Status As Short = Com.ReadPLC(args(0), ReadBack, Count)
        Console.Write("read back " & args(0) & ":")
        For i = 1 To Count
            Console.Write(" " & ReadBack(i))
        Next
        Console.WriteLine(" (status " & Status & ")")
        Host.Close()
    End Sub

End Module
