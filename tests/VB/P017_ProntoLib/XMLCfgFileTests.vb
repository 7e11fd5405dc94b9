' Writes values, saves, and opens the file again to check that saved values come back, including
' an overwritten one and one with angle brackets, while an unsaved write and a missing section
' give the default.
Imports System.Linq
Imports System.Threading
Imports ProntoLib

Public Class XMLCfgFileTests
    <Fact>
    Public Sub WhatIsWrittenAndSavedIsReadAfterAReopen()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "P017_cfg.xml")
        ' Deleting the file first means the reopen sees only what this test saved.
        IO.File.Delete(file)
        Dim cfg As New XMLCfgFile
        cfg.OpenConfigInfo(file)
        cfg.WriteConfigInfo("devices", "count", "2")
        cfg.WriteConfigInfo("ADDR0016a4012345", "name", "Phone <1>")
        cfg.WriteConfigInfo("devices", "count", "3")
        cfg.SaveConfigInfo()
        cfg.WriteConfigInfo("devices", "unsaved", "x")

        Dim again As New XMLCfgFile
        again.OpenConfigInfo(file)
        Assert.Equal("3", again.GetConfigInfoStr("devices", "count", "0"))
        Assert.Equal("Phone <1>", again.GetConfigInfoStr("ADDR0016a4012345", "name", ""))
        Assert.Equal("none", again.GetConfigInfoStr("devices", "unsaved", "none"))
        Assert.Equal("d", again.GetConfigInfoStr("nosection", "count", "d"))
    End Sub
End Class
