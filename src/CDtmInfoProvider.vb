Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Provider of DTM informations: the DTM info, the device versions and the protocol of a
''' version row, read from the same tables as the half in CDtmFunctionProvider.vb.
''' </summary>
Partial Friend Class CDtmInfoProvider

    ''' <summary>
    ''' Name, vendor and version of the DTM from the _MAIN table entries DTM_NAME, DTM_VENDOR
    ''' and DTM_VERSION, translated. Without a _MAIN table the fields stay Nothing.
    ''' </summary>
    Private Function CreateDtmInfo() As FDT.Runtime.RTDtmInfo
        Dim lDtmInfo As New FDT.Runtime.RTDtmInfo

        Dim lMainTable As Hashtable = GetTypeNameTableEntries("_MAIN")
        If lMainTable IsNot Nothing Then
            lDtmInfo.Name = m_DataServer.TryAllTranslate(CStr(lMainTable.Item("DTM_NAME")))
            lDtmInfo.Vendor = m_DataServer.TryAllTranslate(CStr(lMainTable.Item("DTM_VENDOR")))
            lDtmInfo.Version = m_DataServer.TryAllTranslate(CStr(lMainTable.Item("DTM_VERSION")))
        End If 'have main table

        Return lDtmInfo
    End Function 'CreateDtmInfo

    ''' <summary>
    ''' One entry per _VERSION row, in row order. The bus categories come from the row's
    ''' protocol name; a protocol without a known category gives an empty list. Without a
    ''' version table the result is empty.
    ''' </summary>
    Private Function CreateDeviceVersionInfo() As FDT.Runtime.RTDeviceVersionInfo()
        Dim lVersions As New ArrayList

        Dim lVersionTable As CTrovisTable = m_DataServer.GetDtmTable("_VERSION")
        If lVersionTable IsNot Nothing Then
            Try
                For lIndex As Integer = 0 To lVersionTable.RowCount - 1
                    Dim lVersionInfo As New FDT.Runtime.RTDeviceVersionInfo
                    lVersionInfo.DeviceTypeId = lVersionTable.GetItemString(lIndex, "DeviceTypeId")
                    lVersionInfo.ManufacturerId = lVersionTable.GetItemString(lIndex, "ManufacturerId")
                    lVersionInfo.DeviceVersion = lVersionTable.GetItemString(lIndex, "DeviceVersion")
                    lVersionInfo.SubDeviceType = lVersionTable.GetItemString(lIndex, "SubDeviceType")
                    lVersionInfo.Name = TryResolve(lVersionTable, lIndex, lVersionTable.GetItemString(lIndex, "Name"))

                    Dim lstrBusCategory As String = CDtmDefaultProtocolFactory.ConvertProtocolNameToBusCategoryId( _
                        GetProtocolInfo(lVersionTable, lIndex, GetMainTable(lVersionTable, lIndex)).Name)
                    If lstrBusCategory = "" Then
                        lVersionInfo.BusCategories = New String() {}
                    Else
                        lVersionInfo.BusCategories = New String() {lstrBusCategory}
                    End If

                    lVersions.Add(lVersionInfo)
                Next lIndex 'loop over _VERSION rows
            Finally
                lVersionTable.Close()
            End Try
        End If 'have version table

        Return CType(lVersions.ToArray(GetType(FDT.Runtime.RTDeviceVersionInfo)), FDT.Runtime.RTDeviceVersionInfo())
    End Function 'CreateDeviceVersionInfo

    ''' <summary>
    ''' The protocol of a version row: its Protocol cell, or else the PROTOCOL entry of its main
    ''' table. An empty name means the protocol cannot be determined.
    ''' </summary>
    Private Function GetProtocolInfo(ByVal aVersionTable As CTrovisTable, ByVal anVersionRow As Integer, ByVal aMainTable As Hashtable) As FDT.Runtime.RTProtocolInfo
        Dim lProtocolInfo As New FDT.Runtime.RTProtocolInfo
        lProtocolInfo.Name = aVersionTable.GetItemString(anVersionRow, "Protocol")
        If lProtocolInfo.Name = "" AndAlso aMainTable IsNot Nothing Then
            lProtocolInfo.Name = CStr(aMainTable.Item("PROTOCOL")) & ""
        End If 'no protocol cell

        Return lProtocolInfo
    End Function 'GetProtocolInfo

End Class 'CDtmInfoProvider
