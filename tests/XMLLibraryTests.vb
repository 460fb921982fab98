Imports System.Xml
Imports Xunit
Imports SyveNex

Public Class XMLLibraryTests
    ''' <summary>
    ''' Returns the root element, which the tests pass as the context node for each lookup.
    ''' </summary>
    Private Shared Function Load(ByVal Text As String) As XmlNode
        Dim Document As New XmlDocument()
        Document.LoadXml(Text)
        Return Document.DocumentElement
    End Function

    <Fact>
    Public Sub AttributeValueForEachType()
        ' "l" holds 3000000000, which is above Integer.MaxValue (2147483647), so it can only be
        ' read as Long.
        Dim Node As XmlNode = Load("<a n=""12"" s=""txt"" d=""2020-01-02"" l=""3000000000""/>")
        Assert.Equal("txt", XMLLibrary.GetAttributeValue(Node, "s", XMLLibrary.XMLDataType.String))
        Assert.Equal(12, XMLLibrary.GetAttributeValue(Node, "n", XMLLibrary.XMLDataType.Integer))
        Assert.Equal(New DateTime(2020, 1, 2), XMLLibrary.GetAttributeValue(Node, "d", XMLLibrary.XMLDataType.DateTime))
        Assert.Equal(3000000000L, XMLLibrary.GetAttributeValue(Node, "l", XMLLibrary.XMLDataType.Long))
        ' A missing attribute gives each type's default ("", 0, 1900-01-01, 0L), never Nothing.
        Assert.Equal("", XMLLibrary.GetAttributeValue(Node, "none", XMLLibrary.XMLDataType.String))
        Assert.Equal(0, XMLLibrary.GetAttributeValue(Node, "none", XMLLibrary.XMLDataType.Integer))
        Assert.Equal(New DateTime(1900, 1, 1), XMLLibrary.GetAttributeValue(Node, "none", XMLLibrary.XMLDataType.DateTime))
        Assert.Equal(0L, XMLLibrary.GetAttributeValue(Node, "none", XMLLibrary.XMLDataType.Long))
    End Sub

    <Fact>
    Public Sub InnerTextForEachType()
        Dim Node As XmlNode = Load("<r><s>txt<b>2</b></s><i>1,234</i><d>2020-01-02</d><l>3000000000</l><x>abc</x></r>")
        ' The inner text includes text from child elements, so "txt" followed by <b>2</b> reads as
        ' "txt2". The thousands separator in "1,234" is accepted, giving 1234.
        Assert.Equal("txt2", XMLLibrary.GetInnerText(Node, "s", XMLLibrary.XMLDataType.String))
        Assert.Equal(1234, XMLLibrary.GetInnerText(Node, "i", XMLLibrary.XMLDataType.Integer))
        Assert.Equal(New DateTime(2020, 1, 2), XMLLibrary.GetInnerText(Node, "d", XMLLibrary.XMLDataType.DateTime))
        Assert.Equal(3000000000L, XMLLibrary.GetInnerText(Node, "l", XMLLibrary.XMLDataType.Long))
        ' Missing, unparsable and out-of-range text give the defaults.
        Assert.Equal("", XMLLibrary.GetInnerText(Node, "none", XMLLibrary.XMLDataType.String))
        Assert.Equal(0, XMLLibrary.GetInnerText(Node, "x", XMLLibrary.XMLDataType.Integer))
        ' The same "l" element read as Integer gives 0 instead of an overflow exception, while
        ' read as Long it gives the full number.
        Assert.Equal(0, XMLLibrary.GetInnerText(Node, "l", XMLLibrary.XMLDataType.Integer))
        Assert.Equal(New DateTime(1900, 1, 1), XMLLibrary.GetInnerText(Node, "x", XMLLibrary.XMLDataType.DateTime))
    End Sub
End Class
