''' <summary>
''' These tests check the module lookup against a live cat process, comparing it with what .NET's
''' Process reports. WithCat starts the process, runs one check, and always kills it.
''' </summary>
Public Class 获取进程详细信息Tests
    ' Starts cat and waits for it to echo a line, by which time its libraries are mapped.
    Private Shared Sub WithCat(check As Action(Of Process))
        Using p = Process.Start(New ProcessStartInfo("cat") With {.RedirectStandardInput = True, .RedirectStandardOutput = True})
            p.StandardInput.WriteLine()
            p.StandardOutput.ReadLine()
            Try
                check(p)
            Finally
                ' Kill sits in Finally because cat waits on stdin and would outlive a failed
                ' assertion.
                p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Sub NamedModuleIsFoundIgnoringCase()
        WithCat(Sub(p)
                    ' Single throws unless exactly one mapped module is named libc.so.6.
                    Dim libc = p.Modules.Cast(Of ProcessModule).Single(Function(m) m.ModuleName = "libc.so.6")
                    Assert.Equal(CLng(libc.BaseAddress), GetProcessModuleHandle(p.Id, "LIBC.SO.6"))
                End Sub)
    End Sub

    <Fact>
    Sub EmptyNameGivesTheExecutablesBase()
        WithCat(Sub(p) Assert.Equal(CLng(p.MainModule.BaseAddress), GetProcessModuleHandle(p.Id)))
    End Sub

    <Fact>
    Sub NoMatchOrNoProcessGivesZero()
        ' The prefix "libc" gives zero, so names must match whole.
        WithCat(Sub(p) Assert.Equal(0L, GetProcessModuleHandle(p.Id, "libc")))
        Assert.Equal(0L, GetProcessModuleHandle(Integer.MaxValue, "libc.so.6"))
    End Sub

    <Fact>
    Sub Trim0CutsAtTheFirstNull()
        Assert.Equal("abc", Trim0("abc" & Chr(0) & "x" & Chr(0)))
        Assert.Equal("abc", Trim0("abc"))
        ' A leading null is expected to leave the string unchanged.
        Assert.Equal(Chr(0) & "x", Trim0(Chr(0) & "x"))
    End Sub
End Class
