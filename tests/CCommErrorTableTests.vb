Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports Xunit

Public Class CCommErrorTableTests

    <Fact>
    Public Sub GetCommErrorKey_MapsSpecialCecAndUndefinedCodes()
        Assert.Equal("CommErrorSpABORTED", CCommErrorTable.GetCommErrorKey(CRTCommPacket.RTCommErrorCode.cecRTP_MS_SpABORTED))
        Assert.Equal("CommErrorFdtTimeout", CCommErrorTable.GetCommErrorKey(CRTCommPacket.RTCommErrorCode.cecTimeout))
        ' 101 gets no key of its own and falls back to the general CommError key, the key whose
        ' text an upload's device error shows in CommunicationTests.
        Assert.Equal("CommError", CCommErrorTable.GetCommErrorKey(101))
    End Sub

End Class
