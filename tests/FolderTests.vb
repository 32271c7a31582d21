''' <summary>
''' Checks which files clsFreeFolder.bClearFolder deletes, each test in a fresh temp folder with
''' files back-dated through FileWrittenDaysAgo: filter mode takes matching files in subfolders too,
''' AllFiles mode takes any extension but only in the top folder, and a file written just now stays
''' in both.
''' </summary>
Public Class FolderTests

    <Fact>
    Public Sub FilterModePurgesMatchingFilesBeforeTodayInSubfoldersToo()
        Dim sFolder As String = NewFolder()
        Dim sOldLog As String = FileWrittenDaysAgo(Path.Combine(sFolder, "a.log"), 1)
        Dim sOldSubTmp As String = FileWrittenDaysAgo(Path.Combine(sFolder, "sub", "b.tmp"), 3)
        Dim sTodayLog As String = FileWrittenDaysAgo(Path.Combine(sFolder, "c.log"), 0)
        Dim sOldLogx As String = FileWrittenDaysAgo(Path.Combine(sFolder, "d.logx"), 3)
        Dim sOldUpper As String = FileWrittenDaysAgo(Path.Combine(sFolder, "e.LOG"), 3)
        Dim oFolder As New clsFreeFolder(sFolder, ".log|.tmp", False)

        ' Filters are indexed from 0 in the order added (.log 0, .tmp 1, .bak 2); adding one
        ' already present returns False, and an index past the end gives an empty string.
        Assert.False(oFolder.bAddFilter(".tmp"))
        Assert.True(oFolder.bAddFilter(".bak"))
        Assert.Equal(".bak", oFolder.FileFilterByIndex(2))
        Assert.Equal("", oFolder.FileFilterByIndex(3))
        Assert.True(oFolder.bClearFolder())

        Assert.False(File.Exists(sOldLog))
        Assert.False(File.Exists(sOldSubTmp))
        Assert.True(File.Exists(sTodayLog))
        ' d.logx and e.LOG are as old as b.tmp yet stay, so a filter has to match the whole
        ' extension in the same case.
        Assert.True(File.Exists(sOldLogx))
        Assert.True(File.Exists(sOldUpper))
    End Sub

    <Fact>
    Public Sub AllFilesModePurgesOnlyTheTopFolder()
        Dim sFolder As String = NewFolder()
        Dim sOld As String = FileWrittenDaysAgo(Path.Combine(sFolder, "a.any"), 2)
        Dim sToday As String = FileWrittenDaysAgo(Path.Combine(sFolder, "b.any"), 0)
        Dim sOldSub As String = FileWrittenDaysAgo(Path.Combine(sFolder, "sub", "c.any"), 2)
        Dim oFolder As New clsFreeFolder(sFolder, ".log", False)
        oFolder.AllFiles = True

        Assert.True(oFolder.bClearFolder())

        Assert.False(File.Exists(sOld))
        Assert.True(File.Exists(sToday))
        Assert.True(File.Exists(sOldSub))
    End Sub

End Class
