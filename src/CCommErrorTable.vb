' Turns a numeric communication error code into a text key starting with "CommError": three
' special protocol codes get fixed suffixes, and other codes get their enum member name with "cec"
' replaced by "Fdt".
Imports MIDETRA.DTM.FDT.Runtime.Comm

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommErrorTable
	Public Shared Function GetCommErrorKey(ByVal aCommErr As Integer) As String
		Dim astrCommErrorKey As String = "CommError"
		Select Case aCommErr
			'handle special protocol error codes
			Case CRTCommPacket.RTCommErrorCode.cecRTP_MS_SpABORTED
				astrCommErrorKey &= "SpABORTED"
			Case CRTCommPacket.RTCommErrorCode.cecRTP_MS_SpCONNECT
				astrCommErrorKey &= "SpCONNECT"
			Case CRTCommPacket.RTCommErrorCode.cecRTP_MS_SpOTHER
				astrCommErrorKey &= "SpOTHER"
			Case Else
				Dim errorName As String
				errorName = CType(aCommErr, CRTCommPacket.RTCommErrorCode).ToString
				'get rid of cec
				If errorName.StartsWith("cec") Then
					' For example, a member named cecXyz gives "CommErrorFdtXyz". Names without
					' that prefix, including the bare number that an undefined code converts to,
					' leave the key as plain "CommError".
					errorName = "Fdt" & errorName.Substring(3)
					astrCommErrorKey &= errorName
				End If
		End Select
		Return astrCommErrorKey
	End Function
End Class
