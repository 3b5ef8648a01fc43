Imports MIDETRA.DTM.FDT.Runtime

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmTranslator
	Implements IRTTranslator

	Public Const FDT_CATEGORY As String = "Fdt"

	Dim m_TransServer As Model.DataServer.CTransServer = Nothing

	Sub New(ByVal aTransServer As Model.DataServer.CTransServer)
		m_TransServer = aTransServer
	End Sub

	''' <summary>
	''' Resolves relative pathes within XML files
	''' </summary>
	''' <param name="astrAppPath">if relative path in XML file then base path</param>
	''' <param name="aPath">path to resolve</param>
	''' <returns>path with complete path</returns>
	Public Shared Function GetAbsolutePath(ByVal astrAppPath As String, ByVal aPath As String) As String
		If aPath = "" Then Return ""                'Nothing to do

		' Both placeholder spellings stand for the application path.
		aPath = aPath.Replace("$(AppPath)", astrAppPath)
		aPath = aPath.Replace("_(AppPath)", astrAppPath)

		Dim astrPathRoot As String = System.IO.Path.GetPathRoot(aPath)
		' A path without a root is taken as relative to the application path, e.g.
		' "lang\de.xml" with "C:\App" gives "C:\App\lang\de.xml".
		If astrPathRoot = "" Then
			aPath = System.IO.Path.Combine(astrAppPath, aPath)
		End If

		aPath = System.IO.Path.GetFullPath(aPath)

		Return aPath
	End Function

	Public Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean Implements IRTTranslator.GetTextEntry

		If m_TransServer Is Nothing Then
			Return False
		End If
		Dim astrTextKey As String = String.Empty
		Dim strValue As String = String.Empty
		If BuildDictionaryKey(aCategory, aKey, aKeyAttribute, astrTextKey) Then
			strValue = m_TransServer.GetAllDictonaryText(astrTextKey)
			' An empty text counts as not found; aValue is only written on a hit, so otherwise
			' the caller's value stays as it was.
			If Not strValue Is Nothing _
				AndAlso strValue.Length > 0 Then
				aValue = strValue
				Return True
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' Generiert einen Dictionary-Key, welcher zum Abholen des Textes aus einer XML-Datei
	''' verwendet werden kann.
	''' </summary>
	Public Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean Implements IRTTranslator.BuildDictionaryKey
		' An attribute that is empty or "text" adds no suffix: category "Menu", key "Open"
		' gives "Fdt.Menu.Open", attribute "hint" gives "Fdt.Menu.Open.hint".
		If aKeyAttribute Is Nothing _
			OrElse aKeyAttribute.Length = 0 _
			OrElse aKeyAttribute = "text" Then
			aDictKey = FDT_CATEGORY + "." + aCategory + "." + aKey
		Else
			aDictKey = FDT_CATEGORY + "." + aCategory + "." + aKey + "." + aKeyAttribute
		End If
		Return True
	End Function

End Class
