' RDHostExample.exe TEMPLATE.xml ITEM [LIBITEM]: maintains one report item as the host would and
' prints the return code and the whole document.
Module Program
    <STAThread>
    Sub Main(ByVal iArgs() As String)
        Dim lDocument As New XmlDocument
        lDocument.Load(iArgs(0))
        Dim lLibItem As XmlElement = Nothing
        If iArgs.Length > 2 Then lLibItem = FindItem(lDocument, iArgs(2))
        Console.WriteLine(WADRDHostFactory.obtainInterface().MaintainItem(FindItem(lDocument, iArgs(1)), lLibItem, Nothing).ToString())
        lDocument.Save(Console.Out)
        Console.WriteLine()
    End Sub

    Private Function FindItem(ByVal iDocument As XmlDocument, ByVal iName As String) As XmlElement
        Return CType(iDocument.SelectSingleNode("//bi:report_item[@name='" & iName & "']", BINamespaceManager.xmlnsmgr), XmlElement)
    End Function
End Module
