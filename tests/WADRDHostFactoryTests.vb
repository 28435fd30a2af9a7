' One class, so that the tests that open the designer or set the registry flag never run at once.
Public Class WADRDHostFactoryTests
    ''' <summary>
    ''' Every template gets these three data providers. GetDPTechName reads the param that
    ''' INITIAL_STATE names. For DP_A that is QUERY, giving Q_A, while DP_C names QUERY_VIEW and
    ''' gives V_C. That is why the tests expect DP_C as eQueryView and DP_A and DP_B as eBICube.
    ''' </summary>
    Private Const cDataProviders As String =
        "<bi:data_provider name='DP_A'><bi:param name='INITIAL_STATE' value='QUERY'/><bi:param name='QUERY' value='Q_A'/></bi:data_provider>" &
        "<bi:data_provider name='DP_B'><bi:param name='INITIAL_STATE' value='QUERY'/><bi:param name='QUERY' value='Q_B'/></bi:data_provider>" &
        "<bi:data_provider name='DP_C'><bi:param name='INITIAL_STATE' value='QUERY_VIEW'/><bi:param name='QUERY_VIEW' value='V_C'/></bi:data_provider>"
    ''' <summary>
    ''' xUnit builds a new instance of this class for each Fact, so these fields belong to one test.
    ''' The mapping is read back from this same mHost after MaintainItem.
    ''' </summary>
    Private ReadOnly mHost As WADRDHostFactory = WADRDHostFactory.obtainInterface()
    Private mItem As XmlElement
    Private mLibItem As XmlElement

    ' A template whose library item holds WIDTH 500, and an item with these params and bindings.
    Private Sub Load(ByVal iParams As String, ParamArray iBindings() As String)
        Dim lDocument As New XmlDocument
        lDocument.LoadXml("<bi:template xmlns:bi='urn:rdhost:bi'>" & cDataProviders &
                          "<bi:report_item name='LIB'><bi:param name='WIDTH' value='500'/></bi:report_item><bi:report_item name='ITEM'>" & iParams &
                          "<bi:param name='REPORT_DATA_BINDING_LIST'>" & String.Concat(iBindings) & "</bi:param></bi:report_item></bi:template>")
        ' The string has no whitespace between elements, so child positions count elements only.
        ' The three data providers take positions 0 to 2, which puts the library item at 3 and the
        ' item at 4. Adding a provider to cDataProviders shifts both.
        mLibItem = lDocument.DocumentElement.ChildNodes(3)
        mItem = lDocument.DocumentElement.ChildNodes(4)
    End Sub

    ''' <summary>
    ''' Nothing as index leaves out the index attribute, and Nothing as provider leaves out
    ''' DATA_PROVIDER_REF. iTargets adds a target list that refers to DP_C, which Bindings shows as
    ''' :T.
    ''' </summary>
    Private Shared Function Binding(ByVal iIndex As String, ByVal iDP As String, Optional ByVal iTargets As Boolean = False) As String
        Return "<bi:param name='REPORT_DATA_BINDING' type='COMPOSITE'" & If(iIndex Is Nothing, "", " index='" & iIndex & "'") & ">" &
               If(iDP Is Nothing, "", "<bi:param name='DATA_PROVIDER_REF' value='" & iDP & "'/>") &
               If(iTargets, "<bi:param name='TARGET_DATA_PROVIDER_REF_LIST'><bi:param name='TARGET_DATA_PROVIDER_REF' value='DP_C'/></bi:param>", "") & "</bi:param>"
    End Function

    ' Calls MaintainItem as the host does; iUser works the designer dialog once it is open.
    Private Function Maintain(ByVal iUser As Action(Of Form)) As IWADHostedForm.EnumMaintainItemRc
        ' A Windows Forms timer ticks on this thread's message loop, which ShowDialog keeps
        ' pumping, so the tick runs while MaintainItem is blocked in the designer. If no designer
        ' opens, no tick finds the form and the timer is only disposed.
        Dim lTimer As New Timer With {.Interval = 100}
        AddHandler lTimer.Tick, Sub()
                                    Dim lForm As Form = Application.OpenForms("RDbReportDesigner")
                                    If lForm IsNot Nothing Then
                                        ' Stopping before iUser runs keeps it to one run per call,
                                        ' even if it leaves the dialog open.
                                        lTimer.Stop()
                                        Try
                                            iUser(lForm)
                                        Catch
                                            lForm.Close() ' the test then fails instead of waiting on the dialog
                                        End Try
                                    End If
                                End Sub
        lTimer.Start()
        Try
            Return mHost.MaintainItem(mItem, mLibItem, Nothing)
        Finally
            lTimer.Dispose()
        End Try
    End Function

    Private Shared Function Find(ByVal iForm As Form, ByVal iName As String) As Object
        ' The search takes in nested panels too, and a missing name throws on (0), which inside
        ' iUser closes the dialog. The result is Object, so callers reach Text, Value and
        ' PerformClick by late binding.
        Return iForm.Controls.Find(iName, True)(0)
    End Function

    Private Shared Function Rows(ByVal iForm As Form) As BindingList(Of DataSource)
        ' This is the BindingList the stub designer built from DATA_SOURCES_MAPPING, and the stub
        ' copies it back on OK, so edits to it are what the host receives.
        Return Find(iForm, "DataSources").DataSource
    End Function

    Private Shared Sub ClickOK(ByVal iForm As Form)
        Find(iForm, "OK").PerformClick()
    End Sub

    Private Shared Sub ClickCancel(ByVal iForm As Form)
        Find(iForm, "Cancel").PerformClick()
    End Sub

    Private Shared Function Param(ByVal iNode As XmlNode, ByVal iName As String) As XmlElement
        ' Only direct children are searched, and only the first param of that name is returned.
        Return iNode.SelectSingleNode("bi:param[@name='" & iName & "']", BINamespaceManager.xmlnsmgr)
    End Function

    Private Shared Function Value(ByVal iNode As XmlNode, ByVal iName As String) As String
        ' A missing param gives Nothing, so the assertions can tell an absent value from an empty
        ' one.
        Return Param(iNode, iName)?.GetAttribute("value")
    End Function

    ' Each binding in document order as index:DATA_PROVIDER_REF:source=tech name, with :T where it has targets.
    Private Function Bindings() As String()
        Dim lResult As New List(Of String)
        ' Each direct child of the list is one binding, in document order, so the assertions check
        ' the order the host leaves as well as the indices. For example, index 2 with provider
        ' DP_A, source eBICube valued Q_A and a target list gives "2:DP_A:eBICube=Q_A:T". Without
        ' REPORT_DATA_SOURCE the source part is empty, as in "4:DP_A:".
        For Each lBinding As XmlElement In Param(mItem, "REPORT_DATA_BINDING_LIST").ChildNodes
            ' The first child of REPORT_DATA_SOURCE carries the type as its name and the tech name
            ' as its value.
            Dim lSource As XmlElement = Param(lBinding, "REPORT_DATA_SOURCE")?.FirstChild
            lResult.Add(lBinding.GetAttribute("index") & ":" & Value(lBinding, "DATA_PROVIDER_REF") & ":" & If(lSource Is Nothing, "", lSource.GetAttribute("name") & "=" & lSource.GetAttribute("value")) &
                        If(Param(lBinding, "TARGET_DATA_PROVIDER_REF_LIST") Is Nothing, "", ":T"))
        Next
        Return lResult.ToArray()
    End Function

    ' Each entry of the mapping as Cookie:DP_Name:TechName:DPType, "-" for Nothing.
    Private Function Mapping() As String()
        ' A Nothing slot shows as "-", as for the unused index 3 in the mapping test.
        Return mHost.DataSourcesMapping.Cast(Of DataSource).Select(Function(iSource) If(iSource Is Nothing, "-", iSource.Cookie & ":" & iSource.DP_Name & ":" & iSource.TechName & ":" & iSource.DPType.ToString())).ToArray()
    End Function

    <Fact>
    Public Sub DesignerOKWritesNameSizeAndRealignedBindings()
        ' The rows start as A, B, C. RemoveAt(1) leaves A, C; inserting C at the front gives C, A,
        ' C; RemoveAt(2) leaves C, A; Add appends a new row. The expected bindings take their
        ' index from this order: DP_C becomes 1, DP_A becomes 2 and keeps its targets, DP_B is
        ' dropped, and the added row becomes 3 with provider !NEW.
        Load("<bi:param name='REPORT' value='R' text='T'/><bi:param name='HEIGHT' value='400'/>", Binding("1", "DP_A", True), Binding("2", "DP_B", True), Binding("3", "DP_C"))
        Dim lReturned() As DataSource = Nothing
        Assert.Equal(eMaintainItemRc_OK, Maintain(Sub(iForm)
                                                      Find(iForm, "ReportName").Text = "R2"
                                                      Find(iForm, "ReportHeight").Value = 450
                                                      Find(iForm, "ReportWidth").Value = 550
                                                      Dim lRows As BindingList(Of DataSource) = Rows(iForm)
                                                      lRows.RemoveAt(1)
                                                      lRows.Insert(0, lRows(1))
                                                      lRows.RemoveAt(2)
                                                      Find(iForm, "Add").PerformClick()
                                                      lRows(2).TechName = "V_NEW"
                                                      lRows(2).DPType = DataSource.EnumDPType.eQueryView
                                                      lReturned = lRows.ToArray()
                                                      ClickOK(iForm)
                                                  End Sub))
        ' Width 550 is written because it differs from the library item's 500.
        Assert.Equal({"R2", "450", "550"}, {Value(mItem, "REPORT"), Value(mItem, "HEIGHT"), Value(mItem, "WIDTH")})
        Assert.Equal({"1:DP_C:eQueryView=V_C", "2:DP_A:eBICube=Q_A:T", "3:!NEW:eQueryView=V_NEW"}, Bindings())
        ' DataSource does not override Equals, so this passes only if the host holds the very
        ' objects the dialog returned, in the same order.
        Assert.Equal(lReturned, mHost.DataSourcesMapping)
    End Sub

    <Fact>
    Public Sub DesignerCancelLeavesTheItem()
        ' Cancel must leave the item's XML unchanged, yet the mapping is still built from it.
        ' Cookie is the binding index, and TechName and DPType come from the data provider.
        Load("<bi:param name='REPORT' value='R'/><bi:param name='HEIGHT' value='400'/>", Binding("1", "DP_A"), Binding("2", "DP_C"))
        Dim lBefore As String = mItem.OuterXml
        Assert.Equal(eMaintainItemRc_Cancel, Maintain(Sub(iForm)
                                                          Find(iForm, "ReportName").Text = "R2"
                                                          ClickCancel(iForm)
                                                      End Sub))
        Assert.Equal(lBefore, mItem.OuterXml)
        Assert.Equal({"1:DP_A:Q_A:eBICube", "2:DP_C:V_C:eQueryView"}, Mapping())
    End Sub

    <Fact>
    Public Sub RegistryFlagWritesTheTestValuesWithoutTheDesigner()
        Load("", Binding("1", "DP_A", True), Binding("4", "DP_B"), Binding("5", Nothing))
        ' This is the path the stub's RegistryGetBool reads for section WAD, where CBool turns the
        ' DWORD 1 into True. The Finally removes the value so later tests see no flag.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\com.sap.bi.et.common\WAD", "BEXWAD_RIDTEST", 1)
        Try
            ' ClickCancel would turn the result into Cancel, so an OK result shows the designer
            ' never opened.
            Assert.Equal(eMaintainItemRc_OK, Maintain(AddressOf ClickCancel))
        Finally
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\com.sap.bi.et.common\WAD", True).DeleteValue("BEXWAD_RIDTEST")
        End Try
        ' Two new test sources take indices 1 and 2, and the DP_A binding moves to 3 with its
        ' targets. The bindings at 4 and 5 are gone.
        Assert.Equal({"TEST_NAME", "600", "300"}, {Value(mItem, "REPORT"), Value(mItem, "HEIGHT"), Value(mItem, "WIDTH")})
        Assert.Equal({"1:!NEW:eBICube=QU_T1_COOKIE1", "2:!NEW:eBICube=QU_T2_NOCOOKIE1", "3:DP_A:eBICube=QU_T1_COOKIE1:T"}, Bindings())
    End Sub

    <Fact>
    Public Sub GetNextFreeIndexGivesTheLowestIndexNoBindingHolds()
        Load("", Binding("1", "DP_A"), Binding("3", "DP_B"))
        ' Indices 1 and 3 are held, so the lowest free one is 2.
        Assert.Equal(2, WADRDHostFactory.GetNextFreeIndex(mItem))
    End Sub

    <Fact>
    Public Sub MappingFromXmlKeepsGapsNumbersBindingsAndTypesSources()
        ' DP_X is no data provider of the template; the second index 4 is a duplicate.
        Load("", Binding("4", "DP_A"), Binding(Nothing, "DP_X"), Binding("4", "DP_C"))
        ' Only the mapping is wanted, so the result code goes unchecked.
        Maintain(AddressOf ClickCancel)
        ' The mapping slot is the binding index. The duplicate 4 on DP_C ends at 1 and the binding
        ' without an index at 2, while slot 3 stays Nothing. DP_X has no data provider in the
        ' template, so its tech name is empty while its type is eBICube.
        Assert.Equal({"1:DP_C:V_C:eQueryView", "2:DP_X::eBICube", "-", "4:DP_A:Q_A:eBICube"}, Mapping())
        ' After Cancel the bindings keep document order and gain no data source, but their indices
        ' are rewritten to match the mapping.
        Assert.Equal({"4:DP_A:", "2:DP_X:", "1:DP_C:"}, Bindings())
    End Sub

    <Fact>
    Public Sub ParametersFallBackToTheLibraryItemAndABadHeightIsIgnored()
        ' Neither the item nor the library item has REPORT, so the name shows empty. "abc" shows
        ' as 0, and the width falls back to the library's 500.
        Load("<bi:param name='HEIGHT' value='abc'/>")
        Dim lShown() As String = Nothing
        Assert.Equal(eMaintainItemRc_OK, Maintain(Sub(iForm)
                                                      lShown = {Find(iForm, "ReportName").Text, Find(iForm, "ReportHeight").Value.ToString(), Find(iForm, "ReportWidth").Value.ToString()}
                                                      ClickOK(iForm)
                                                  End Sub))
        Assert.Equal({"", "0", "500"}, lShown)
        ' Only a value that differs is written: the width stays the library item's.
        Assert.Equal({"0", Nothing}, {Value(mItem, "HEIGHT"), Value(mItem, "WIDTH")})
    End Sub

    <Fact>
    Public Sub DuplicateCookieFromTheDesignerKeepsOnlyItsFirstPosition()
        Load("", Binding("1", "DP_A"), Binding("2", "DP_B"))
        Assert.Equal(eMaintainItemRc_OK, Maintain(Sub(iForm)
                                                      ' The second row now shares cookie 1 with the first,
                                                      ' so only the first keeps a binding and DP_B's
                                                      ' binding is removed.
                                                      Rows(iForm)(1).Cookie = "1"
                                                      ClickOK(iForm)
                                                  End Sub))
        Assert.Equal({"1:DP_A:eBICube=Q_A"}, Bindings())
    End Sub

    <Fact>
    Public Sub KeptBindingsAreFoundByTheirIndexNotTheirPlace()
        ' The bindings start in document order 2 then 1. After OK they are sorted by index, and
        ' DP_A keeps its target list because it is matched by index 1, not by its first place.
        Load("", Binding("2", "DP_B"), Binding("1", "DP_A", True))
        Assert.Equal(eMaintainItemRc_OK, Maintain(AddressOf ClickOK))
        Assert.Equal({"1:DP_A:eBICube=Q_A:T", "2:DP_B:eBICube=Q_B"}, Bindings())
        ' The designer shows no gap, so the binding moves to index 1.
        Load("", Binding("2", "DP_B"))
        Assert.Equal(eMaintainItemRc_OK, Maintain(AddressOf ClickOK))
        Assert.Equal({"1:DP_B:eBICube=Q_B"}, Bindings())
    End Sub
End Class
