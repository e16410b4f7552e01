Imports CaldaZa
Imports CaldaZa.ITaskProc

Public Class CTaskProcTests
    Private Shared Function NewTempFolder() As String
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cz-tests-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    <Fact>
    Public Sub InitGetHelperInfoReleaseKeepsItsWorkFolderForTheSession()
        Dim sTemp As String = NewTempFolder()
        Dim tp As New CTaskProc()
        tp.Init(New CGlobalSettings With {.m_sTempFolderPath = sTemp})
        Assert.Single(IO.Directory.GetDirectories(sTemp))

        Dim info As New CHelperInfo With {.procedureID = EProcID.ConvertFile, .srcFilesList = New List(Of EFileType) From {EFileType.Pdf}}
        Assert.Equal(ERetCode.rc_Ok, tp.GetHelperInfo(EHelperID.XML, info))
        Assert.Equal(New EFileType() {EFileType.Xml}, info.srcFilesList.ToArray())
        Assert.Equal(New EFileType() {EFileType.Text, EFileType.Xml}, info.dstFilesList.ToArray())

        info.procedureID = EProcID.Print
        Assert.Equal(ERetCode.rc_UnsupportedFeature, tp.GetHelperInfo(EHelperID.XML, info))

        tp.Release()
        Assert.Empty(IO.Directory.GetDirectories(sTemp))
        Assert.Equal(ERetCode.rc_NotInitialized, tp.GetHelperInfo(EHelperID.XML, info))
        IO.Directory.Delete(sTemp, True)
    End Sub

    <Fact>
    Public Sub RequestsAnswerNotInitializedBeforeInitAndInvalidExchangeWithoutOne()
        Dim tp As New CTaskProc()
        Assert.Equal(ERetCode.rc_NotInitialized, tp.GetDocInfo(New GetInfo_DataExchange()))
        Assert.Equal(ERetCode.rc_NotInitialized, tp.PrintFile(Nothing))

        ' Without global settings Init takes the defaults (the system temp folder).
        tp.Init()
        Try
            Assert.Equal(ERetCode.rc_InvalidDataExchangePtr, tp.GetDocInfo(Nothing))
            Assert.Equal(ERetCode.rc_InvalidDataExchangePtr, tp.ConvertFile(Nothing))
            Assert.Equal(ERetCode.rc_InvalidDataExchangePtr, tp.PrintFile(Nothing))
            Assert.Equal(ERetCode.rc_InvalidDataExchangePtr, tp.GetHelperInfo(EHelperID.XML, Nothing))
            Assert.Equal(ERetCode.rc_InvalidParameter, tp.ConvertFile(New Convert_DataExchange With {.mw = Nothing}))
        Finally
            tp.Release()
        End Try
    End Sub
End Class
