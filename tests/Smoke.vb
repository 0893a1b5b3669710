<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Class Smoke
    <Fact>
    Public Sub ReadsBack()
        Dim f As New Form
        Dim c As New ABCom
        f.Controls.Add(c)
        f.Show()
        c.PortOpen = True
        Dim v(3) As Double
        v(1) = 12 : v(2) = -34 : v(3) = 56
        Dim w = c.WritePLC("N7:0", v, 3)
        Dim r(3) As Double
        Dim s = c.ReadPLC("N7:0", r, 3)
        Console.WriteLine("w=" & w & " s=" & s & " " & r(1) & " " & r(2) & " " & r(3))
        Assert.Equal(CShort(-1), s)
        Assert.Equal(-34.0, r(2))
        f.Close()
    End Sub
End Class
