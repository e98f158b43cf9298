Public Enum eComparison
    EQUAL
    NOTEQUAL
    LESSTHAN
    GREATERTHAN
    CHANGED
End Enum
''' <summary>
''' Helpers for reading and writing node attributes, and for building and reading REQUEST command
''' messages.
''' </summary>
Module XMLAssist

    'XMLGetAttributeAsInteger returns the integer value of the
    'specified attribute at the specified node, or 0 if the node
    'does not exist or the attribute is not numeric
    Public Function XMLGetAttributeAsInteger(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String) As Integer
        Dim strValue As String
        ' A missing node or attribute throws here and leaves strValue as Nothing. IsNumeric
        ' rejects Nothing, so the result is 0.
        Try
            strValue = vobjNode.Attributes.GetNamedItem(vstrAttribName).Value
        Catch ex As Exception
        End Try
        If IsNumeric(strValue) Then
            ' CInt rounds fractions to the nearest even number, so "2.5" gives 2 and "3.5" gives
            ' 4.
            XMLGetAttributeAsInteger = CInt(strValue)
        Else
            XMLGetAttributeAsInteger = 0
        End If
    End Function
    'XMLGetAttributeAsDouble returns the double value of the
    'specified attribute at the specified node, or 0 if the node
    'does not exist or the attribute is not numeric
    Public Function XMLGetAttributeAsDouble(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String) As Double
        Dim strValue As String
        Try
            strValue = vobjNode.Attributes.GetNamedItem(vstrAttribName).Value
        Catch ex As Exception
        End Try
        If IsNumeric(strValue) Then
            XMLGetAttributeAsDouble = CDbl(strValue)
        Else
            XMLGetAttributeAsDouble = 0
        End If
    End Function

    'XMLGetAttributeText returns the string value of the
    'specified attribute at the specified node, or vstrDefault
    'if the node does not exist. If vstrDefault is omitted,
    'a zero-length string is returned
    Public Function XMLGetAttributeText(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String, Optional ByVal vstrDefault As String = "") As String
        Try
            XMLGetAttributeText = vobjNode.Attributes.GetNamedItem(vstrAttribName).Value
        Catch ex As Exception
            XMLGetAttributeText = vstrDefault
        End Try
    End Function
    'GetAttributeAsDate returns the date value of the
    'specified attribute at the specified node, or an empty date if the node
    'does not exist or the attribute is not a date
    Public Function XMLGetAttributeAsDate(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String) As Date
        Dim strValue As String
        Try
            strValue = vobjNode.Attributes.GetNamedItem(vstrAttribName).Value
        Catch ex As Exception
        End Try
        ' IsDate and CDate follow the current culture's date formats. Nothing here is
        ' Date.MinValue.
        If IsDate(strValue) Then
            XMLGetAttributeAsDate = CDate(strValue)
        Else
            XMLGetAttributeAsDate = Nothing
        End If
    End Function
    'XMLGetAttributeAsBoolean returns the boolean value of the
    'specified attribute at the specified node, or false
    'if the node does not exist
    Public Function XMLGetAttributeAsBoolean(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String) As Boolean
        Dim strValue As String
        Try
            strValue = vobjNode.Attributes.GetNamedItem(vstrAttribName).Value
        Catch ex As Exception
        End Try
        Try
            ' CBool accepts "True", "False" and numbers, where any nonzero number is True.
            ' Anything else, including a missing attribute, lands in the Catch and gives False.
            XMLGetAttributeAsBoolean = CBool(strValue)
        Catch ex As Exception
            XMLGetAttributeAsBoolean = False
        End Try
    End Function

    'XMLAttributeValueExists returns true if the specified attribute is present
    Public Function XMLAttributeValueExists(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String) As Boolean
        Dim strValue As String
        Try
            ' This only tests for presence, so an attribute with an empty value still counts as
            ' present.
            strValue = vobjNode.Attributes.GetNamedItem(vstrAttribName).Value
            XMLAttributeValueExists = True
        Catch ex As Exception
            XMLAttributeValueExists = False
        End Try
    End Function
    'XMLSetAttributeValue sets the value of the specified attribute at the 
    'specified node, adding the attribute if necessary.
    'The function returns true if successful, and false if unsuccessful
    Public Function XMLSetAttributeValue(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String, ByVal vobjValue As Object) As Boolean

        Dim objAttrib As System.Xml.XmlAttribute
        Try
            objAttrib = vobjNode.OwnerDocument.CreateAttribute(vstrAttribName)
            objAttrib.Value = CStr(vobjValue)
            ' Append replaces an existing attribute of the same name, so this both adds and
            ' updates.
            vobjNode.Attributes.Append(objAttrib)
            XMLSetAttributeValue = True
        Catch ex As Exception
            XMLSetAttributeValue = False
        End Try
    End Function

    Public Function XMLCopyAttribute(ByVal vxmlSourceNode As System.Xml.XmlNode, ByVal vxmlDestNode As System.Xml.XmlNode, ByVal vstrSrceAttribName As String) As Boolean
        If Not XMLAttributeValueExists(vxmlSourceNode, vstrSrceAttribName) Then Return False
        Return XMLSetAttributeValue(vxmlDestNode, vstrSrceAttribName, XMLGetAttributeText(vxmlSourceNode, vstrSrceAttribName))
    End Function
    'XMLRemoveAttribute removes an attribute value from a node if it exists, returns true if successful
    Public Function XMLRemoveAttribute(ByVal vobjNode As System.Xml.XmlNode, ByVal vstrAttribName As String) As Boolean

        Try
            ' RemoveNamedItem returns Nothing instead of throwing when the attribute is absent, so
            ' a missing attribute still gives True. Only a node with no attribute collection gives
            ' False.
            vobjNode.Attributes.RemoveNamedItem(vstrAttribName)
            XMLRemoveAttribute = True
        Catch ex As Exception
            XMLRemoveAttribute = False
        End Try
    End Function
    'Function XMLAppendNodes adds the specified nodes to the specified destination node 
    Public Function XMLAppendNodes(ByVal vobjDestNode As System.Xml.XmlNode, ByVal ParamArray vobjChildNodes() As System.Xml.XmlNode) As Boolean

        Dim i As Integer
        For i = 0 To UBound(vobjChildNodes)
            ' Clone makes a deep copy, so the source nodes stay where they are.
            vobjDestNode.AppendChild(vobjChildNodes(i).Clone)
        Next i
    End Function

    Public Function XMLGetCommand(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim xmlNode As Xml.XmlNode
        ' The first child of the document must be the REQUEST element. With a leading XML
        ' declaration, this reads the declaration, and COMMAND comes back empty.
        xmlNode = xmlDoc.ChildNodes(0)
        Return XMLGetAttributeText(xmlNode, "COMMAND", "")
    End Function
    Public Function XMLGetParam(ByVal xmlDoc As System.Xml.XmlDocument, ByVal ParamIndex As Integer) As String
        Dim xmlNode As Xml.XmlNode
        ' "//" searches the whole document, not only under the first child. The first PARAMETER
        ' with a matching INDEX wins.
        xmlNode = xmlDoc.ChildNodes(0).SelectSingleNode("//PARAMETER[@INDEX=" & ParamIndex & "]")
        If xmlNode Is Nothing Then Return String.Empty
        Return XMLGetAttributeText(xmlNode, "VALUE", "")
    End Function
    Public Function XMLGetParamCount(ByVal xmlDoc As System.Xml.XmlDocument) As Integer
        ' Counts PARAMETER elements anywhere in the document, at any depth.
        Return xmlDoc.SelectNodes("//PARAMETER").Count
    End Function
    ''' <summary>
    ''' Builds a REQUEST element holding the command and one PARAMETER per argument, with INDEX
    ''' numbered from 0 in argument order. For example, ("X", "a", "b") gives INDEX 0 for "a" and
    ''' INDEX 1 for "b".
    ''' </summary>
    Public Function CreateCommand(ByVal cmd As String, ByVal ParamArray param() As String) As Byte()
        Dim xmlDoc As xml.XmlDocument = New xml.XmlDocument
        Dim xmlCmd As xml.XmlElement = xmlDoc.CreateElement("REQUEST")
        Dim xmlNode As xml.XmlNode
        Dim xmlAtt As xml.XmlAttribute = xmlDoc.CreateAttribute("COMMAND")
        xmlAtt.Value = cmd
        xmlCmd.Attributes.Append(xmlAtt)
        Dim i As Integer
        For i = 0 To param.Length - 1
            xmlNode = xmlDoc.CreateElement("PARAMETER")
            xmlAtt = xmlDoc.CreateAttribute("INDEX")
            ' The Integer index is stored as its decimal text.
            xmlAtt.Value = i
            xmlNode.Attributes.Append(xmlAtt)
            xmlAtt = xmlDoc.CreateAttribute("VALUE")
            xmlAtt.Value = param(i)
            xmlNode.Attributes.Append(xmlAtt)
            xmlCmd.AppendChild(xmlNode)
        Next
        ' The element is never added to xmlDoc; only its OuterXml is used. That text ends with a
        ' null character before it is encoded.
        CreateCommand = EncodeString(xmlCmd.OuterXml & vbNullChar)
    End Function
    Public Function XmlGetParamPayload(ByVal xmlDoc As xml.XmlDocument, ByVal ParamNo As Integer) As xml.XmlNode
        Dim xmlNode As xml.XmlNode
        ' The payload is the first child of the PARAMETER whose INDEX is ParamNo.
        xmlNode = xmlDoc.ChildNodes(0).SelectSingleNode("//PARAMETER[@INDEX=" & ParamNo & "]")
        If Not xmlNode Is Nothing Then xmlNode = xmlNode.FirstChild
        Return xmlNode
    End Function

End Module
