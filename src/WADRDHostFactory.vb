' Lets the Web Application Designer hand one report item to the Report Designer and write the
' result back into the item's XML. MaintainItem first reads the item's REPORT_DATA_BINDING entries
' into an array of data sources, each keyed by a cookie that is the binding's index as text, and
' records the old bindings in hashtables. The array goes to the designer, and when the designer
' closes with OK, the report name, size and returned array are written back.
' AlignXMLFromDataSourcesMapping then uses the recorded old bindings to renumber kept bindings,
' create bindings for new sources and delete the rest. It therefore relies on
' ConstructDataSourcesMappingFromXML having run first on the same instance.
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.hosted
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.WADServices.WADsBIXDoc
Imports System.Windows.Forms
Imports com.sap.bi.et.common

Public Class WADRDHostFactory
    Implements hosted.IWADHostedForm
    Implements hosted.IMultiDataProviderHostedForm

    ''' <summary>
    ''' Names of the bi:param entries read and written in the item XML; REPORT_DATA_BINDING children
    ''' of REPORT_DATA_BINDING_LIST carry a 1-based "index" attribute that also serves as the
    ''' cookie.
    ''' </summary>
    Public Const cREPORT_DATA_BINDING_LIST As String = "REPORT_DATA_BINDING_LIST"
    Public Const cREPORT_DATA_BINDING As String = "REPORT_DATA_BINDING"
    Public Const cREPORT_DATA_SOURCE As String = "REPORT_DATA_SOURCE"
    Public Const cREPORT As String = "REPORT"
    Public Const cHEIGHT As String = "HEIGHT"
    Public Const cWIDTH As String = "WIDTH"
    ''' <summary>
    ''' Holds the most recent instance returned by obtainInterface.
    ''' </summary>
    Private Shared sSingleInstance As WADRDHostFactory
    ''' <summary>
    ''' Set by MaintainItem; getParameterValue and setParameterValue read and write parameters on
    ''' this node, and mLibItemTagNode supplies fallback values.
    ''' </summary>
    Private mItemTagNode As System.Xml.XmlElement
    Private mLibItemTagNode As System.Xml.XmlElement

    ''' <summary>
    ''' Array of DataSource, one slot per binding position; slot i matches binding index i+1, and
    ''' slots with no data provider stay Nothing.
    ''' </summary>
    Private mDataSourcesMapping As System.Array

    ''' <summary>
    ''' These collections are refilled by ConstructDataSourcesMappingFromXML on every call, and the
    ''' index-keyed ones are what AlignXMLFromDataSourcesMapping uses to find the old binding node
    ''' for a returned cookie.
    ''' </summary>
    Private mOldCookieToNodeMap As System.Collections.Hashtable ' map Cookie String to node
    ''' <summary>
    ''' Holds only bindings that had a DATA_PROVIDER_REF, so a cookie returned for an empty slot
    ''' counts as unknown during alignment.
    ''' </summary>
    Private mOldCookieToIndexMap As System.Collections.Hashtable ' map Cookie String to index
    Private mOldIndexToNodeMap As System.Collections.Hashtable ' map index to node
    Private mOldNodeList As System.Collections.ArrayList

    ''' <summary>
    ''' Creates a new instance on every call and stores it in the shared field, so earlier state is
    ''' not reused.
    ''' </summary>
    Public Shared Function obtainInterface() As hosted.IWADHostedForm
        sSingleInstance = New WADRDHostFactory
        Return sSingleInstance
    End Function

    ''' <summary>
    ''' Returns OK only when the designer closes with OK, or when the registry test flag is set; an
    ''' exception from the designer or any other dialog result yields Cancel and leaves the XML
    ''' untouched.
    ''' </summary>
    Public Function MaintainItem(ByVal iItemTagNode As System.Xml.XmlElement, ByVal iLibItemTagNode As System.Xml.XmlElement, ByVal iServicesProvider As hosted.IWADHostServicesProvider, Optional ByVal iIsLibItem As Boolean = False) As hosted.IWADHostedForm.EnumMaintainItemRc Implements hosted.IWADHostedForm.MaintainItem
        Dim lReportDesigner As ReportDesigner.RDbReportDesigner = New ReportDesigner.RDbReportDesigner

        mItemTagNode = iItemTagNode
        mLibItemTagNode = iLibItemTagNode
        ' Must run before alignment, because it refills the old cookie and index maps that
        ' AlignXMLFromDataSourcesMapping reads later.
        mDataSourcesMapping = ConstructDataSourcesMappingFromXML(mItemTagNode, mLibItemTagNode)


        lReportDesigner.DATA_SOURCES_MAPPING = mDataSourcesMapping

        ' Get The RD Parameters
        lReportDesigner.ReportName = getParameterValue(cREPORT)
        ' A missing or non-numeric height makes the conversion throw; the exception is swallowed
        ' and the designer keeps whatever height it already had.
        Try
            lReportDesigner.ReportHeight = CType(getParameterValue(cHEIGHT), Integer)
        Catch
        End Try
        Try
            lReportDesigner.ReportWidth = CType(getParameterValue(cWIDTH), Integer)
        Catch
        End Try
        Dim lDialogResult As System.Windows.Forms.DialogResult
        ' With the registry test flag set, the designer is not shown. For example, positions 0 and
        ' 1 have no cookie and become new bindings with indices 1 and 2, while position 2 carries
        ' cookie "1" and moves an existing binding with index 1 to index 3.
        If BExRegistryServices.RegistryGetBool("WAD", "BEXWAD_RIDTEST", False) Then
            ' For TEST
            lReportDesigner.ReportName = "TEST_NAME"
            lReportDesigner.ReportHeight = 600
            lReportDesigner.ReportWidth = 300
            Dim lDataSources As System.Collections.ArrayList = New System.Collections.ArrayList
            Dim lDataSource As hosted.IMultiDataProviderHostedForm.DataSource
            lDataSource = New hosted.IMultiDataProviderHostedForm.DataSource
            lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eBICube
            lDataSource.TechName = "QU_T1_COOKIE1"
            lDataSource.Text = "QU_T1_Text_Cookie1"
            lDataSources.Add(lDataSource)
            lDataSource = New hosted.IMultiDataProviderHostedForm.DataSource
            lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eBICube
            lDataSource.TechName = "QU_T2_NOCOOKIE1"
            lDataSource.Text = "QU_T2_Text_NOCookie1"
            lDataSources.Add(lDataSource)
            lDataSource = New hosted.IMultiDataProviderHostedForm.DataSource
            lDataSource.Cookie = "1"
            lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eBICube
            lDataSource.TechName = "QU_T1_COOKIE1"
            lDataSource.Text = "QU_T1_Text_Cookie1"
            lDataSources.Add(lDataSource)
            ' The Following are just for the test environment , to compare with the actual result!!!
            setParameterValue(cREPORT, lReportDesigner.ReportName, lReportDesigner.ReportText)
            setParameterValue(cHEIGHT, CStr(lReportDesigner.ReportHeight), CStr(lReportDesigner.ReportHeight))
            setParameterValue(cWIDTH, CStr(lReportDesigner.ReportWidth), CStr(lReportDesigner.ReportWidth))
            ' Replaces the array built from the XML, while the old maps from that build stay in
            ' place for alignment.
            mDataSourcesMapping = lDataSources.ToArray
            AlignXMLFromDataSourcesMapping(mItemTagNode, iServicesProvider)
            Return hosted.IWADHostedForm.EnumMaintainItemRc.eMaintainItemRc_OK
        End If

        '  --- Start Report designer
        ' Set Your toolname found by the Msg Servides
        BExMsg.BExAssertMessagePopup.ChangeToolName("BEx Report Designer")

        ' The tool name is switched for the designer's message popups for as long as the designer
        ' runs.
        Try
            lDialogResult = lReportDesigner.RunFromWAD()
        Catch ex As Exception
            Log.Trace.Exception(ex, "External exception in Report Designer (execution)")
            BExMsg.BExAssertMessagePopup.ChangeToolName("BEx Web Application Designer")
            Return hosted.IWADHostedForm.EnumMaintainItemRc.eMaintainItemRc_Cancel
        End Try

        ' The tool name is set back here, or in the Catch above when the designer throws.
        BExMsg.BExAssertMessagePopup.ChangeToolName("BEx Web Application Designer")


        ' Parameters are written before the XML is aligned; height and width are stored as text
        ' for both value and display text.
        If lDialogResult = Windows.Forms.DialogResult.OK Then
            setParameterValue(cREPORT, lReportDesigner.ReportName, lReportDesigner.ReportText)
            setParameterValue(cHEIGHT, CStr(lReportDesigner.ReportHeight), CStr(lReportDesigner.ReportHeight))
            setParameterValue(cWIDTH, CStr(lReportDesigner.ReportWidth), CStr(lReportDesigner.ReportWidth))
            ' Takes the designer's possibly reordered array; its order decides the new binding
            ' indices.
            mDataSourcesMapping = lReportDesigner.DATA_SOURCES_MAPPING
            AlignXMLFromDataSourcesMapping(mItemTagNode, iServicesProvider)
            Return hosted.IWADHostedForm.EnumMaintainItemRc.eMaintainItemRc_OK
        Else
            Return hosted.IWADHostedForm.EnumMaintainItemRc.eMaintainItemRc_Cancel
        End If


    End Function

    ''' <summary>
    ''' Looks up the item's own value, passing the library item's value (or the "%NV%" marker) as
    ''' the default, and turns the marker into an empty string.
    ''' </summary>
    Private Function getParameterValue(ByVal iAttrName As String) As String
        Log.Debug.Assert(mItemTagNode IsNot Nothing, "No information provided", "")

        Dim lValue As String = WADsBIXDoc.Simple.getParameterValueOrDefault(mItemTagNode, iAttrName, WADsBIXDoc.GetParamValue(mLibItemTagNode, iAttrName, "%NV%"))
        If lValue = "%NV%" Then
            Return ""
        Else
            Return lValue
        End If
    End Function

    ''' <summary>
    ''' Compares only the value, so a call whose value is unchanged does not write a new text
    ''' either.
    ''' </summary>
    Private Sub setParameterValue(ByVal iAttrName As String, ByVal iNewValue As String, ByVal iNewText As String)
        'Only need to set the value if it differs from the current value
        If getParameterValue(iAttrName) <> iNewValue Then
            Log.Debug.Assert(mItemTagNode IsNot Nothing, "No information provided", "")
            WADsBIXDoc.Simple.setParameter(mItemTagNode, iAttrName, iNewValue, iNewText)
        End If
    End Sub


    ''' <summary>
    ''' Reads and writes the same field that MaintainItem fills and alignment reads.
    ''' </summary>
    Public Property DataSourcesMapping() As System.Array Implements hosted.IMultiDataProviderHostedForm.DataSourcesMapping
        Get
            Return mDataSourcesMapping
        End Get
        Set(ByVal Value As System.Array)
            mDataSourcesMapping = Value
        End Set
    End Property

    ''' <summary>
    ''' Pads with Nothing up to iSize. For example, an empty list padded to 3 gets three entries, so
    ''' index 3 can be written at slot 2.
    ''' </summary>
    Private Sub AssureArraySize(ByVal iArray As System.Collections.ArrayList, ByVal iSize As Integer)
        While iArray.Count < iSize
            iArray.Add(Nothing)
        End While
    End Sub

    ''' <summary>
    ''' Walks every REPORT_DATA_BINDING under REPORT_DATA_BINDING_LIST in document order. Each
    ''' binding's index becomes its array slot (index-1) and its cookie, and that binding is
    ''' recorded in the old maps.
    ''' </summary>
    Private Function ConstructDataSourcesMappingFromXML(ByVal iItemTagNode As System.Xml.XmlElement, ByVal iLibItemTagNode As System.Xml.XmlElement) As System.Array
        Dim IndexCnt As Integer = 0
        Dim lDataSources As New System.Collections.ArrayList
        Dim lReportDataBindingListNode As System.Xml.XmlElement
        ' Resetting the maps here means each call forgets bindings recorded by an earlier call.
        mOldNodeList = New System.Collections.ArrayList
        mOldCookieToIndexMap = New System.Collections.Hashtable
        mOldIndexToNodeMap = New System.Collections.Hashtable
        mOldCookieToNodeMap = New System.Collections.Hashtable
        lReportDataBindingListNode = WADsBIXDoc.Simple.getParameterNode(mItemTagNode, cREPORT_DATA_BINDING_LIST)
        If Not lReportDataBindingListNode Is Nothing Then
            ' For  Handling General old format correctly
            AssureUniqueCollectionMemberIndices(lReportDataBindingListNode)
        End If
        ' End Pre
        Dim lDPName As String
        Dim lNodes As System.Xml.XmlNodeList
        ' Uses a descendant search, so a REPORT_DATA_BINDING_LIST anywhere below the item is
        ' included.
        lNodes = iItemTagNode.SelectNodes(".//bi:param[@name='" & cREPORT_DATA_BINDING_LIST & "']/bi:param[@name='" & cREPORT_DATA_BINDING & "']", wadconst.BINamespaceManager.xmlnsmgr)

        ' 1 Findout The Real Datasources of Items , based on Previous schema (before last Webi Light)
        ' 1.1 and Collect Cookies
        ' 1.2 AssureArraySize Datasources[Index]
        Dim lRDBindingNode As System.Xml.XmlElement

        For Each lRDBindingNode In lNodes
            ' DUT
            mOldNodeList.Add(lRDBindingNode)
            ' Ensure Unique Index
            Dim lIndex As Integer = 0
            ' A missing or non-numeric index is replaced by the loop count plus one and written
            ' back. For example, the third binding gets 3 even if another binding already uses 3,
            ' in which case the Hashtable.Add below throws.
            Try
                lIndex = Integer.Parse(lRDBindingNode.GetAttribute("index"))
            Catch ex As Exception
                lIndex = IndexCnt + 1
                lRDBindingNode.SetAttribute("index", lIndex.ToString())
            End Try
            Log.Debug.Assert(lIndex <> 0, "No information provided", "")
            Log.Debug.Assert(Not mOldIndexToNodeMap.ContainsKey(lIndex), "No information provided", "")
            mOldIndexToNodeMap.Add(lIndex, lRDBindingNode)
            mOldCookieToNodeMap.Add(lIndex.ToString(), lRDBindingNode)
            ' DUT
            lDPName = WADsBIXDoc.Simple.getParameterValueOrDefault(lRDBindingNode, "DATA_PROVIDER_REF", "%NV%")
            ' No Point to Place the Node , as we have only the DPs , so assume here the Cookie is used that would Do a getinbetween of the 
            AssureArraySize(lDataSources, lIndex)
            If lDPName = "%NV%" Then
                ' A binding without a data provider keeps its slot as Nothing and gets no entry in
                ' the cookie-to-index map.
                lDataSources(lIndex - 1) = Nothing
            Else
                lDataSources(lIndex - 1) = ObtainDataSource(lDPName, iItemTagNode, lIndex.ToString)
                mOldCookieToIndexMap.Add(lIndex.ToString, lIndex)
            End If

            IndexCnt = IndexCnt + 1
        Next

        ' Converts to a typed DataSource array; padded gaps stay Nothing.
        mDataSourcesMapping = lDataSources.ToArray(GetType(hosted.IMultiDataProviderHostedForm.DataSource))
        Return mDataSourcesMapping

    End Function

    ' Re-Order Items after Change , evtl. Cookie!=index+1
    Private Sub AlignXMLFromDataSourcesMapping(ByVal iItemTagNode As System.Xml.XmlElement, ByVal iServicesProvider As hosted.IWADHostServicesProvider)
        Dim IndexCnt As Integer

        If Not (mDataSourcesMapping Is Nothing) Then
            ' Working data type
            'CookiesToIndex
            Dim lNewCookieToIndexMap As System.Collections.Hashtable
            lNewCookieToIndexMap = New System.Collections.Hashtable
            '' Places to check for Cookie Change
            '' - New Ordering Allowed from The list of The RD
            For IndexCnt = 0 To mDataSourcesMapping.Length - 1
                ' Only entries with a non-empty cookie take part in reordering; entries without a
                ' cookie are handled as new below.
                If Not mDataSourcesMapping.GetValue(IndexCnt) Is Nothing AndAlso CType(mDataSourcesMapping.GetValue(IndexCnt), hosted.IMultiDataProviderHostedForm.DataSource).Cookie <> String.Empty Then
                    Dim lCurrCookie As String = CType(mDataSourcesMapping.GetValue(IndexCnt), hosted.IMultiDataProviderHostedForm.DataSource).Cookie
                    ' When a cookie repeats, only its first position is kept and the repeat is
                    ' logged.
                    If lNewCookieToIndexMap.ContainsKey(lCurrCookie) Then
                        Log.Trace.Fail("Illegal Duplicate cookie Entry " + IndexCnt.ToString + " " + CType(mDataSourcesMapping.GetValue(IndexCnt), hosted.IMultiDataProviderHostedForm.DataSource).ToString, "")
                    Else
                        lNewCookieToIndexMap.Add(lCurrCookie, IndexCnt)
                    End If
                End If
            Next
            Dim lCookieKey As String
            Dim lKeptCookieList As New System.Collections.ArrayList
            Dim lKeptNodeList As New System.Collections.ArrayList
            Dim lNewIndex As Integer, lOldIndex As Integer
            Dim lCollectPropertiesOfOldCookies As System.Collections.Hashtable
            lCollectPropertiesOfOldCookies = New System.Collections.Hashtable
            ' First Align Request from RD with present Bindings
            For Each lCookieKey In lNewCookieToIndexMap.Keys
                If mOldCookieToIndexMap.ContainsKey(lCookieKey) Then
                    ' For example, if cookie "2" now sits at position 0, the old node with index 2
                    ' is given index 1, and any other binding already at index 1 is moved to the
                    ' next free index.
                    lNewIndex = CInt(lNewCookieToIndexMap.Item(lCookieKey))
                    lOldIndex = CInt(mOldCookieToIndexMap.Item(lCookieKey))
                    ' We leave a note , that We are doing Something to Data Provider
                    lCollectPropertiesOfOldCookies.Add(lNewIndex, lOldIndex)

                    Dim lOldNode As System.Xml.XmlElement
                    ' The old binding is looked up by its index, whatever its place in the XML.
                    lOldNode = CType(mOldIndexToNodeMap.Item(lOldIndex), System.Xml.XmlElement)
                    ' Align with RD ! ? 
                    AlterIndexAndAlign(iItemTagNode, lOldNode, lNewIndex + 1, CType(mDataSourcesMapping.GetValue(lNewIndex), hosted.IMultiDataProviderHostedForm.DataSource))
                    lKeptCookieList.Add((lNewIndex + 1).ToString)
                    lKeptNodeList.Add(lOldNode)
                Else
                    ' A cookie that does not match an old binding with a data provider is logged
                    ' and gets no node, so nothing is written for it.
                    Log.Debug.Fail("Unknown Cookie returned by RD", "")
                End If
            Next lCookieKey

            Dim lAddedDataProviders As New System.Collections.ArrayList
            For IndexCnt = 0 To mDataSourcesMapping.Length - 1
                Dim lCurrDS As hosted.IMultiDataProviderHostedForm.DataSource
                lCurrDS = CType(mDataSourcesMapping.GetValue(IndexCnt), hosted.IMultiDataProviderHostedForm.DataSource)
                ' A Nothing slot is logged and gets no binding node, so any node at that index is
                ' removed below unless a kept cookie claimed it.
                If lCurrDS Is Nothing Then
                    Log.Debug.Fail("Gap in returned Section List of RD ? ", "")
                    lAddedDataProviders.Add(IndexCnt)
                Else
                    If lCurrDS.Cookie = String.Empty Then
                        ' The marker name is written as DATA_PROVIDER_REF by AlignNodeData, since
                        ' DP_Name is now non-empty.
                        lCurrDS.DP_Name = "!NEW"
                        Dim lNEWNode As System.Xml.XmlElement
                        ' Calls the overload that finds or creates the node for this index, unlike
                        ' the one above that takes an existing node.
                        lNEWNode = AlterIndexAndAlign(iItemTagNode, IndexCnt + 1, lCurrDS)
                        lKeptCookieList.Add((IndexCnt + 1).ToString)
                        lKeptNodeList.Add(lNEWNode)
                    End If
                End If
            Next IndexCnt

            ' New Code adjust Reference Orders
            Dim lReportDataBindingListNode As System.Xml.XmlElement
            lReportDataBindingListNode = WADsBIXDoc.Simple.getParameterNode(iItemTagNode, cREPORT_DATA_BINDING_LIST)
            If Not lReportDataBindingListNode Is Nothing Then
                Dim lPotentialRemovals As System.Collections.ArrayList = New System.Collections.ArrayList
                Dim lNode As System.Xml.XmlElement
                ' Candidates are collected first and removed in a second loop, because removing
                ' children while enumerating ChildNodes would disturb the enumeration.
                For Each lNode In lReportDataBindingListNode.ChildNodes
                    If isParamNode(lNode) Then
                        If lNode.GetAttribute("name") = cREPORT_DATA_BINDING Then
                            If Not lNode.HasAttribute("index") Then
                                lPotentialRemovals.Add(lNode)
                            Else
                                ' A binding whose index is empty or the "%NV%" marker is removed
                                ' even if it was kept.
                                If lNode.GetAttribute("index") = "%NV%" OrElse lNode.GetAttribute("index") = String.Empty Then
                                    lPotentialRemovals.Add(lNode)
                                Else
                                    If Not lKeptNodeList.Contains(lNode) Then
                                        lPotentialRemovals.Add(lNode)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next lNode
                ' Second Round ?
                For Each lNode In lPotentialRemovals
                    lNode.ParentNode.RemoveChild(lNode)
                Next lNode
                ' Check Duplicate Index
                lReportDataBindingListNode = WADsBIXDoc.Simple.getParameterNode(iItemTagNode, cREPORT_DATA_BINDING_LIST)
                If Not lReportDataBindingListNode Is Nothing Then
                    AlignCollectionMembersByIndex(lReportDataBindingListNode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds or creates the COMPOSITE binding with this index, copies the data source into it, and
    ''' gives every other binding with the same index the next free index, so the index stays
    ''' unique.
    ''' </summary>
    Private Function AlterIndexAndAlign(ByVal iTagNode As System.Xml.XmlElement, ByVal iIndex As Integer _
                        , ByVal iDatasource As hosted.IMultiDataProviderHostedForm.DataSource) As System.Xml.XmlElement

        Dim lMyNode As System.Xml.XmlElement
        lMyNode = GetIndexNodeCreating(iTagNode, iIndex)
        AlignNodeData(lMyNode, iDatasource)
        ' assuere unique index, Mandantory. See Above Assume unique index, leads To wrong errors in Past !!
        Dim lNode As System.Xml.XmlElement
        ' Searches only the direct REPORT_DATA_BINDING_LIST child of the item.
        For Each lNode In iTagNode.SelectNodes("bi:param[@name='" & cREPORT_DATA_BINDING_LIST & "']/bi:param[@name='" & cREPORT_DATA_BINDING & "' and @index='" & iIndex.ToString() & "']", wadconst.BINamespaceManager.xmlnsmgr)
            If Not lNode Is lMyNode Then
                ' GetNextFreeIndex runs again for each duplicate, after the previous duplicate has
                ' been renumbered, so each duplicate can get a different index.
                lNode.SetAttribute("index", GetNextFreeIndex(iTagNode).ToString)
            End If
        Next lNode
        Return lMyNode
    End Function

    ''' <summary>
    ''' Same as the overload above, but reuses an existing binding node and renumbers it to iIndex
    ''' before moving any other binding that has iIndex.
    ''' </summary>
    Private Function AlterIndexAndAlign(ByVal iTagNode As System.Xml.XmlElement, ByVal iOldNode As System.Xml.XmlElement, ByVal iIndex As Integer, ByVal iDatasource As hosted.IMultiDataProviderHostedForm.DataSource) As System.Xml.XmlElement
        AlignNodeData(iOldNode, iDatasource)
        ' assuere unique index
        If iOldNode.GetAttribute("index") <> iIndex.ToString() Then
            iOldNode.SetAttribute("index", iIndex.ToString())
        End If
        Dim lNode As System.Xml.XmlElement
        For Each lNode In iTagNode.SelectNodes("bi:param[@name='" & cREPORT_DATA_BINDING_LIST & "']/bi:param[@name='" & cREPORT_DATA_BINDING & "' and @index='" & iIndex.ToString() & "']", wadconst.BINamespaceManager.xmlnsmgr)
            If Not lNode Is iOldNode Then
                lNode.SetAttribute("index", GetNextFreeIndex(iTagNode).ToString)
            End If
        Next lNode
        Return iOldNode
    End Function

    ''' <summary>
    ''' Returns the smallest index from 1 to 99 that no binding uses. If all 99 are taken, it
    ''' asserts and returns the Integer default 0.
    ''' </summary>
    Public Shared Function GetNextFreeIndex(ByVal iTagNode As System.Xml.XmlElement) As Integer
        Dim lCount As Integer
        For lCount = 1 To 99
            If iTagNode.SelectSingleNode("bi:param[@name='" & cREPORT_DATA_BINDING_LIST & "']/bi:param[@name='" & cREPORT_DATA_BINDING & "' and @index='" & lCount.ToString() & "']", wadconst.BINamespaceManager.xmlnsmgr) Is Nothing Then
                Return lCount
            End If
        Next lCount
        Log.Debug.Assert(False, "Node Space Exhausted", "")
    End Function


    ''' <summary>
    ''' Writes DATA_PROVIDER_REF only when a name is known. The data source type is written as
    ''' REPORT_DATA_SOURCE and as a child under it that holds the technical name and text, and every
    ''' other child under REPORT_DATA_SOURCE is removed.
    ''' </summary>
    Private Sub AlignNodeData(ByVal iDATABindingNode As System.Xml.XmlElement, ByVal iDatasource As hosted.IMultiDataProviderHostedForm.DataSource)
        If iDatasource.DP_Name <> String.Empty Then
            WADsBIXDoc.Simple.setParameter(iDATABindingNode, "DATA_PROVIDER_REF", iDatasource.DP_Name, "")
        End If
        WADsBIXDoc.Simple.setParameter(iDATABindingNode, cREPORT_DATA_SOURCE, iDatasource.DPType.ToString)
        Dim lNewNode As System.Xml.XmlElement
        ' The type name from the enum's ToString forms the path, so the child node is named after
        ' the data source type.
        lNewNode = WADsBIXDoc.Simple.getParameterNodeCreating(iDATABindingNode, cREPORT_DATA_SOURCE + "/" + iDatasource.DPType.ToString)
        lNewNode.SetAttribute("value", iDatasource.TechName)
        ' ??? Maybe we should check iDatasource.Text first( may be a bit slower but more precise
        lNewNode.SetAttribute("text", iDatasource.Text)
        ' And then remove other Report Sources ??? for Webi do not neee it. had been in List for Bex Maybe Do we
        ' Remove all siblings from the List of the same iDPType
        Dim lNode As System.Xml.XmlElement
        Dim lPotentialRemovals As System.Collections.ArrayList = New System.Collections.ArrayList
        ' Removals are gathered before deleting, for the same enumeration reason as in
        ' AlignXMLFromDataSourcesMapping.
        For Each lNode In lNewNode.ParentNode.ChildNodes
            If Not lNode Is lNewNode Then
                lPotentialRemovals.Add(lNode)
            End If
        Next lNode
        For Each lNode In lPotentialRemovals
            lNode.ParentNode.RemoveChild(lNode)
        Next lNode
        ' Remove old references to Datapro
        If iDatasource.Cookie = String.Empty Then
            Dim lNode2 As System.Xml.XmlElement
            lNode2 = WADsBIXDoc.GetParamNode(iDATABindingNode, "TARGET_DATA_PROVIDER_REF_LIST")
            If Not lNode2 Is Nothing Then
                lNode2.ParentNode.RemoveChild(lNode2)
            End If
        End If

    End Sub

    Private Function GetIndexNodeCreating(ByVal iTagNode As System.Xml.XmlElement, ByVal iIndex As Integer) As System.Xml.XmlElement
        Dim lNode As System.Xml.XmlElement = WADsBIXDoc.Simple.getParameterNodeCreating(iTagNode, "bi:param[@name='" & cREPORT_DATA_BINDING_LIST & "']/bi:param[@name='" & cREPORT_DATA_BINDING & "' and @type='COMPOSITE' and @index='" & iIndex.ToString() & "']")
        Log.Debug.Assert(Not lNode Is Nothing, "No information provided", "")
        Return lNode
    End Function

    ''' <summary>
    ''' Searches the whole owning document for a bi:data_provider with the given name. When none
    ''' exists, the result carries only the name and cookie; otherwise the technical name and a type
    ''' derived from INITIAL_STATE are added.
    ''' </summary>
    Private Function ObtainDataSource(ByVal iDPName As String, ByVal iDocNode As System.Xml.XmlElement, ByVal iCookie As String) As hosted.IMultiDataProviderHostedForm.DataSource
        Dim lExistingNode As System.Xml.XmlElement

        lExistingNode = CType(iDocNode.OwnerDocument.SelectSingleNode("//bi:data_provider[@name='" & iDPName & "']", wadconst.BINamespaceManager.xmlnsmgr), System.Xml.XmlElement)

        Dim lDataSource As hosted.IMultiDataProviderHostedForm.DataSource
        lDataSource = New hosted.IMultiDataProviderHostedForm.DataSource
        lDataSource.DP_Name = iDPName
        lDataSource.Cookie = iCookie
        If lExistingNode Is Nothing Then
            Return lDataSource
        End If
        lDataSource.DP_Name = iDPName
        lDataSource.TechName = WADsBIXDoc.GetDPTechName(lExistingNode, "")
        ' "QUERY_VIEW" and "VIEW" both map to a query view. Any unrecognised state, including a
        ' missing one, clears the technical name and leaves DPType at its default.
        Select Case WADsBIXDoc.Simple.getParameterValueOrDefault(lExistingNode, "INITIAL_STATE", "%NV%")
            Case "QUERY_VIEW", "VIEW"
                lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eQueryView
            Case "QUERY"
                lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eBICube
            Case "SELECTION_OBJECT"
                lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eBISelectionObject
            Case "INFOPROVIDER"
                lDataSource.DPType = hosted.IMultiDataProviderHostedForm.DataSource.EnumDPType.eMultiProvider
            Case Else
                Log.Debug.Fail("Unknown infoprovider type", "")
                lDataSource.TechName = String.Empty
        End Select
        ' Save Original Cookie (resp. Section for robustness reason)
        lDataSource.Cookie = iCookie

        Return lDataSource
    End Function
End Class
