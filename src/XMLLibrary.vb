Imports System.Xml

Public Class XMLLibrary

    ''' <summary>
    ''' The chosen member decides the type of the value returned.
    ''' </summary>
    Public Enum XMLDataType
        [String] = 0
        [Integer] = 1
        [DateTime] = 2
        [Long] = 3
    End Enum

    ''' <summary>
    ''' Returns a String, Integer, DateTime or Long according to DataType. A missing attribute,
    ''' unparsable text or any exception, including a Nothing node, gives "", 0 or 1 Jan 1900
    ''' instead of throwing, so a stored zero looks the same as a missing one.
    ''' </summary>
    Public Shared Function GetAttributeValue(ByVal Node As XmlNode, ByVal AttributeName As String, ByVal DataType As XMLDataType) As Object
        'The Value to Obtain
        Dim Output As Object = New Object

        'Create an Output of the Same Type of Data
        Select Case DataType
            'Handle the String Portion Here
            Case XMLDataType.String
                Try
                    ' Node.Attributes is Nothing for non-element nodes; the resulting exception is
                    ' caught and yields "".
                    If Node.Attributes.ItemOf(AttributeName) IsNot Nothing Then
                        Output = Node.Attributes.ItemOf(AttributeName).Value
                    Else
                        Output = ""
                    End If

                Catch
                    'It Was Blank, so set it to Blank Here:
                    Output = ""
                End Try

                'Handle the Integer Portion Here
            Case XMLDataType.[Integer]
                ' IsNumeric accepts text CInt cannot hold, e.g. "3000000000"; the overflow is
                ' caught and gives 0. Fractions are rounded, so "12.6" gives 13.
                Try
                    'Check if the Node and AttributeName Exist or not
                    If Node.Attributes.ItemOf(AttributeName) IsNot Nothing AndAlso IsNumeric(Node.Attributes.ItemOf(AttributeName).Value) = True Then
                        'Now Set it from the Node
                        Output = CInt(Node.Attributes.ItemOf(AttributeName).Value)
                    Else
                        'It Was Blank, so set it to Zero Here:
                        Output = 0
                    End If
                Catch
                    'It Was Blank, so set it to Zero Here:
                    Output = 0
                End Try

                'Handle the Date/Time Here
            Case XMLDataType.[DateTime]
                ' IsDate and CDate follow the current culture, so "03/04/2020" can read as March
                ' or April depending on the thread.
                Try
                    'Check if the Node and AttributeName Exist or not
                    If Node.Attributes.ItemOf(AttributeName) IsNot Nothing AndAlso IsDate(Node.Attributes.ItemOf(AttributeName).Value) = True Then

                        'Set the Value Here
                        ' Rebuilding from Ticks leaves the Kind Unspecified.
                        Output = New DateTime(CDate(Node.Attributes.ItemOf(AttributeName).Value).Ticks)

                    Else
                        ' The date literal is always 1 Jan 1900, whatever the culture.
                        Output = #1/1/1900#
                    End If
                Catch
                    Output = #1/1/1900#
                End Try

                'Handle the Long Integer Here
            Case XMLDataType.Long
                Try
                    'Check if the Node and AttributeName Exist or not
                    If Node.Attributes.ItemOf(AttributeName) IsNot Nothing AndAlso IsNumeric(Node.Attributes.ItemOf(AttributeName).Value) = True Then
                        'Now Set it from the Node
                        Output = CLng(Node.Attributes.ItemOf(AttributeName).Value)
                    Else
                        'It Was Blank, so set it to Zero Here:
                        Output = 0L
                    End If
                Catch
                    'It Was Blank, so set it to Zero Here:
                    Output = 0L
                End Try
        End Select

        'Return the Output as a String, Int, or Date Time
        Return Output

    End Function

    ''' <summary>
    ''' Same defaults as GetAttributeValue. XPath is evaluated relative to Node and only the first
    ''' match is used.
    ''' </summary>
    Public Shared Function GetInnerText(ByVal Node As XmlNode, ByVal XPath As String, ByVal DataType As XMLDataType) As Object
        'The Value to Obtain
        Dim Output As Object = New Object

        'Create an Output of the Same Type of Data
        Select Case DataType
            'Handle the String Portion Here
            Case XMLDataType.String
                ' InnerText joins the text of all descendants, e.g. <a>1<b>2</b></a> gives "12".
                Try
                    'Now Check that the Node.SelectSingleNode(XPath) isnt Nothing and its InnerText isnt Nothing
                    If Node.SelectSingleNode(XPath) IsNot Nothing AndAlso Node.SelectSingleNode(XPath).InnerText IsNot Nothing Then
                        'Now Set it from the Node
                        Output = Node.SelectSingleNode(XPath).InnerText
                    Else
                        'It Was Blank, so set it to Blank Here:
                        Output = ""
                    End If
                Catch
                    'It Was Blank, so set it to Blank Here:
                    Output = ""
                End Try

                'Handle the Integer Portion Here
            Case XMLDataType.[Integer]
                ' Commas are removed before conversion, so "1,234" gives 1234. Values outside
                ' Integer range are caught and give 0.
                Try
                    'Now Check that the Node.SelectSingleNode(XPath) isnt Nothing and its InnerText is Numeric
                    If Node.SelectSingleNode(XPath) IsNot Nothing AndAlso Node.SelectSingleNode(XPath).InnerText IsNot Nothing AndAlso IsNumeric(Node.SelectSingleNode(XPath).InnerText) = True Then
                        'Now Set it from the Node
                        Output = CInt(Replace(Node.SelectSingleNode(XPath).InnerText, ",", ""))
                    Else
                        'It Was Blank, so set it to Zero Here:
                        Output = 0
                    End If
                Catch
                    'It Was Blank, so set it to Zero Here:
                    Output = 0
                End Try

                'Handle the Date/Time Here
            Case XMLDataType.[DateTime]
                Try
                    'Now Check that the Node.SelectSingleNode(XPath) isnt Nothing and its InnerText is a Date
                    If Node.SelectSingleNode(XPath) IsNot Nothing AndAlso Node.SelectSingleNode(XPath).InnerText IsNot Nothing AndAlso IsDate(Node.SelectSingleNode(XPath).InnerText) = True Then
                        'Now Set it from the Node
                        Output = New DateTime(CDate(Node.SelectSingleNode(XPath).InnerText).Ticks)
                    Else
                        'It Was Blank, so set it to the Default Date Here:
                        Output = #1/1/1900#
                    End If
                Catch
                    'It Was Blank, so set it to the Default Date Here:
                    Output = #1/1/1900#
                End Try

                'Handle the Long Integer Here
            Case XMLDataType.Long
                ' Values outside Long range are caught and give 0.
                Try
                    'Now Check that the Node.SelectSingleNode(XPath) isnt Nothing and its InnerText is Numeric
                    If Node.SelectSingleNode(XPath) IsNot Nothing AndAlso Node.SelectSingleNode(XPath).InnerText IsNot Nothing AndAlso IsNumeric(Node.SelectSingleNode(XPath).InnerText) = True Then
                        'Now Set it from the Node
                        Output = CLng(Replace(Node.SelectSingleNode(XPath).InnerText, ",", ""))
                    Else
                        'It Was Blank, so set it to Zero Here:
                        Output = 0L
                    End If
                Catch
                    'It Was Blank, so set it to Zero Here:
                    Output = 0L
                End Try
        End Select

        'Return the Output as a String, Int, or Date Time
        Return Output

    End Function

End Class
