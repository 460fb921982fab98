Imports System.IO
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Xml


Public Class SMSLibrary
    ' The time, in ten-thousandths of a second, that the last file name used.
    Private Shared LastNameTime As Long = 0

    ''' <summary>
    ''' Writes one XML request file into the pickup folder per call. The name combines schedule
    ''' time, campaign ID and the current time to a ten-thousandth of a second, taken later than
    ''' the last name's when the clock has not moved on, so repeat calls get distinct names.
    ''' </summary>
    Public Shared Sub SendSMS(ByVal CampaignID As Long, ByVal HermesFolder As String, ByVal MSISDNList As List(Of String), ByVal Message As String, ByVal VendorName As String, ByVal ScheduleDateTime As DateTime)

        'Handle Creation of XML Settings
        Dim WriterSettings As XmlWriterSettings

        'Create the XML Object and initialize its settings
        WriterSettings = New XmlWriterSettings
        WriterSettings.Indent = True

        'Utilize an Output Path
        If HermesFolder.EndsWith("\") = False Then
            ' Ensures a separator before the file name, e.g. "C:\Out" becomes "C:\Out\".
            HermesFolder = HermesFolder & "\"
        End If

        'Handle Creation of XML Writer
        Dim XMLOutput As XmlWriter
        Dim MSISDN As String
        Dim NameTime As Long = Now.Ticks \ 1000

        SyncLock GetType(SMSLibrary)
            If NameTime <= LastNameTime Then NameTime = LastNameTime + 1
            LastNameTime = NameTime
        End SyncLock

        'Utilize the XML Writer with Proper Settings Saving to the HermesFolder Given
        XMLOutput = XmlWriter.Create(HermesFolder & "s_IMSUK_" & ScheduleDateTime.ToString("yyyyMMddHHmmss") & "_" & CampaignID & "_" & New DateTime(NameTime * 1000).ToString("yyyyMMddHHmmssffff") & ".xml", WriterSettings)
        ' Disposing the writer flushes and closes the file even when a write throws.
        Using XMLOutput

            'Start the Document XML
            XMLOutput.WriteStartDocument()

            'Start the MessageDetails Element
            XMLOutput.WriteStartElement("MessageDetails")

            'Write the xmlns Attributes
            XMLOutput.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            ' Passing "xmlns" as the prefix with no namespace emits a namespace declaration
            ' (xmlns:xsd) rather than an ordinary attribute.
            XMLOutput.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")

            'Write the UserMsgID and UserTag Fields
            XMLOutput.WriteElementString("UserMsgID", Guid.NewGuid.ToString)
            XMLOutput.WriteElementString("UserTag", "NA")

            'Print MSISDNList
            XMLOutput.WriteStartElement("MSISDNList")

            'Write the MSISDN Details
            For Each MSISDN In MSISDNList
                XMLOutput.WriteStartElement("MSISDNDetails")
                XMLOutput.WriteElementString("MSISDN", MSISDN)
                ' MCC and MNC are the same fixed values for every number.
                XMLOutput.WriteElementString("MCC", "000")
                XMLOutput.WriteElementString("MNC", "00")
                XMLOutput.WriteEndElement()
            Next

            'Close the MSISDNList Element
            XMLOutput.WriteEndElement()

            'Write the SMSMessage Now to the XML Writer
            XMLOutput.WriteElementString("SMSMessage", Message)
            XMLOutput.WriteElementString("VendorName", VendorName)
            ' The Long campaign ID is written as its decimal text.
            XMLOutput.WriteElementString("CampaignID", CampaignID)


            'Close the MessageDetails Element
            XMLOutput.WriteEndElement()

            'Close the XML Document
            XMLOutput.WriteEndDocument()

        End Using
    End Sub
 
End Class
