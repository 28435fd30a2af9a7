' Stand-in for the host's template XML services, doing the real work on System.Xml. A parameter
' is a bi:param element with the attributes name, value and, where used, text, index and type;
' parameters nest.
Namespace com.sap.bi.et.wad

    Namespace wadconst
        Public Class BINamespaceManager
            Public Const cBINamespace As String = "urn:rdhost:bi"
            Public Shared ReadOnly xmlnsmgr As XmlNamespaceManager = CreateManager()

            Private Shared Function CreateManager() As XmlNamespaceManager
                Dim lManager As New XmlNamespaceManager(New NameTable)
                lManager.AddNamespace("bi", cBINamespace)
                Return lManager
            End Function
        End Class
    End Namespace

    Namespace WADServices
        Public Class WADsBIXDoc

            Public Shared Function isParamNode(ByVal iNode As XmlNode) As Boolean
                Return TypeOf iNode Is XmlElement AndAlso iNode.LocalName = "param" AndAlso iNode.NamespaceURI = wadconst.BINamespaceManager.cBINamespace
            End Function

            ' The direct child bi:param of that name, else Nothing.
            Public Shared Function GetParamNode(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
                Return ChildParams(iNode).Find(Function(lParam) lParam.GetAttribute("name") = iName)
            End Function

            ' That child's value, else the default; also the default when there is no node.
            Public Shared Function GetParamValue(ByVal iNode As XmlElement, ByVal iName As String, ByVal iDefault As String) As String
                If iNode Is Nothing Then Return iDefault
                Dim lParam As XmlElement = GetParamNode(iNode, iName)
                If lParam Is Nothing OrElse Not lParam.HasAttribute("value") Then Return iDefault
                Return lParam.GetAttribute("value")
            End Function

            ' The data provider's child param that its INITIAL_STATE names holds the tech name.
            Public Shared Function GetDPTechName(ByVal iDataProviderNode As XmlElement, ByVal iDefault As String) As String
                Return GetParamValue(iDataProviderNode, GetParamValue(iDataProviderNode, "INITIAL_STATE", ""), iDefault)
            End Function

            ' A member whose index repeats an earlier sibling's gets the lowest index from 1 that
            ' no sibling holds. Members without an index stay as they are.
            Public Shared Sub AssureUniqueCollectionMemberIndices(ByVal iListNode As XmlElement)
                Dim lMembers As List(Of XmlElement) = ChildParams(iListNode)
                Dim lSeen As New List(Of String)
                For Each lMember As XmlElement In lMembers
                    If lMember.HasAttribute("index") Then
                        If lSeen.Contains(lMember.GetAttribute("index")) Then
                            Dim lFree As Integer = 1
                            While lMembers.Exists(Function(lOther) lOther.GetAttribute("index") = lFree.ToString())
                                lFree += 1
                            End While
                            lMember.SetAttribute("index", lFree.ToString())
                        End If
                        lSeen.Add(lMember.GetAttribute("index"))
                    End If
                Next
            End Sub

            ' Puts the members in ascending numeric index order.
            Public Shared Sub AlignCollectionMembersByIndex(ByVal iListNode As XmlElement)
                For Each lMember As XmlElement In ChildParams(iListNode).OrderBy(Function(lParam) Val(lParam.GetAttribute("index")))
                    iListNode.AppendChild(lMember)
                Next
            End Sub

            Private Shared Function ChildParams(ByVal iNode As XmlElement) As List(Of XmlElement)
                Return iNode.ChildNodes.Cast(Of XmlNode).Where(AddressOf isParamNode).Cast(Of XmlElement).ToList()
            End Function

            Public Class Simple
                Public Shared Function getParameterNode(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
                    Return GetParamNode(iNode, iName)
                End Function

                Public Shared Function getParameterValueOrDefault(ByVal iNode As XmlElement, ByVal iName As String, ByVal iDefault As String) As String
                    Return GetParamValue(iNode, iName, iDefault)
                End Function

                ' Finds or creates the direct child of that name; sets its value, and its text when given.
                Public Shared Sub setParameter(ByVal iNode As XmlElement, ByVal iName As String, ByVal iValue As String, Optional ByVal iText As String = Nothing)
                    Dim lParam As XmlElement = getParameterNodeCreating(iNode, iName)
                    lParam.SetAttribute("value", iValue)
                    If iText IsNot Nothing Then lParam.SetAttribute("text", iText)
                End Sub

                ' iPath is steps joined by "/": a param name, or bi:param[@a='x' and @b='y']. Each
                ' step takes the first child param that matches, else creates one.
                Public Shared Function getParameterNodeCreating(ByVal iNode As XmlElement, ByVal iPath As String) As XmlElement
                    Dim lNode As XmlElement = iNode
                    For Each lStep As String In iPath.Split("/"c)
                        Dim lAttributes As New Dictionary(Of String, String)
                        For Each lMatch As Match In Regex.Matches(lStep, "@(\w+)='([^']*)'")
                            lAttributes(lMatch.Groups(1).Value) = lMatch.Groups(2).Value
                        Next
                        If lAttributes.Count = 0 Then lAttributes("name") = lStep
                        Dim lChild As XmlElement = ChildParams(lNode).Find(Function(lParam) lAttributes.All(Function(lPair) lParam.GetAttribute(lPair.Key) = lPair.Value))
                        If lChild Is Nothing Then
                            lChild = lNode.OwnerDocument.CreateElement("bi", "param", wadconst.BINamespaceManager.cBINamespace)
                            For Each lPair As KeyValuePair(Of String, String) In lAttributes
                                lChild.SetAttribute(lPair.Key, lPair.Value)
                            Next
                            lNode.AppendChild(lChild)
                        End If
                        lNode = lChild
                    Next
                    Return lNode
                End Function
            End Class

        End Class
    End Namespace

End Namespace
