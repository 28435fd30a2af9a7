' Stand-in for the host application's plug-in interfaces: only what the hosted form implements
' and calls. The host itself is not rebuilt.
Namespace com.sap.bi.et.wad.hosted

    Public Interface IWADHostedForm
        Enum EnumMaintainItemRc
            eMaintainItemRc_OK
            eMaintainItemRc_Cancel
        End Enum

        Function MaintainItem(ByVal iItemTagNode As XmlElement, ByVal iLibItemTagNode As XmlElement, ByVal iServicesProvider As IWADHostServicesProvider, Optional ByVal iIsLibItem As Boolean = False) As EnumMaintainItemRc
    End Interface

    Public Interface IMultiDataProviderHostedForm
        Property DataSourcesMapping() As System.Array

        Class DataSource
            Enum EnumDPType
                eBICube
                eQueryView
                eBISelectionObject
                eMultiProvider
            End Enum

            Public Property Cookie As String = String.Empty
            Public Property DP_Name As String = String.Empty
            Public Property TechName As String = String.Empty
            Public Property Text As String = String.Empty
            Public Property DPType As EnumDPType
        End Class
    End Interface

    ' The host hands it in; the hosted form calls nothing on it.
    Public Interface IWADHostServicesProvider
    End Interface

End Namespace
