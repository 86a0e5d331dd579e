' Wraps a check-and-card scanner behind two parallel sets of overloads: the ones taking a device
' name call the MTMICR driver functions and pass each returned status to HandleError, so a failure
' becomes an ExcellaException, while the ones taking a Uri and a caller-supplied WebClient talk to
' the device over HTTP under the /excella path and never call HandleError. The query and scan
' methods on both sides load the XML reply with external resolution disabled and hand one element
' to a result type's constructor. The Parse functions turn device keywords into enum values, and
' the Get functions turn enum values back into keywords for outgoing XML.
Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Friend Module modDeviceInterface

#Region " Constant Declarations "

  ''' <summary>
  ''' Not anchored, so a driver name matches if any part of it holds one of the three
  ''' prefix-dot-prefix patterns followed by exactly three digits; names that do not match are
  ''' silently skipped by DeviceEnumDevices.
  ''' </summary>
  Private Const FIND_DEVICE_REGEX As String = "ImageSafe\.ImageSafe\d{3}|STX\.STX\d{3}|EXCELLA\.EXC\d{3}"

#End Region

#Region " Device Interface (Base) Functions "

  ''' <summary>
  ''' Device indices start at 1 and rise until the driver answers MICR_ST_DEVICE_NOT_FOUND, which is
  ''' the only status that ends the loop normally; any other non-OK status throws through
  ''' HandleError and abandons the partial list. Returns an empty list when index 1 is already not
  ''' found.
  ''' </summary>
  Friend Function DeviceEnumDevices() As List(Of String)

    Dim msResult As MICR_STATUS
    Dim strDevice As String = Nothing
    Dim arrDeviceNames As New List(Of String)
    Dim i As Integer = 0

    'Loop through getting the names of all supported devices.
    'The loop will exit at MTMICRGetDevice returns MICR_ST_DEVICE_NOT_FOUND.
    Do
      ' Incremented before the call, so the first index queried is 1, not 0.
      i += 1
      msResult = MTMICRGetDevice(i, strDevice)
      If msResult = MICR_STATUS.MICR_ST_DEVICE_NOT_FOUND Then
        Exit Do
      Else
        HandleError(msResult)
        ' Only names matching FIND_DEVICE_REGEX are kept, with surrounding spaces removed; the
        ' untrimmed name is what the regex sees.
        If Regex.IsMatch(strDevice, FIND_DEVICE_REGEX) Then arrDeviceNames.Add(strDevice.Trim)
      End If
    Loop

    'Return the array of device names
    Return arrDeviceNames

  End Function

  Friend Sub DeviceOpenDevice(ByVal strDeviceName As String)

    Dim msResult As MICR_STATUS
    msResult = MTMICROpenDevice(strDeviceName)
    HandleError(msResult)

  End Sub

  Friend Sub DeviceCloseDevice(ByVal strDeviceName As String)

    Dim msResult As MICR_STATUS
    msResult = MTMICRCloseDevice(strDeviceName)
    HandleError(msResult)

  End Sub

  ''' <summary>
  ''' Asks for the info section named DeviceUsage and passes the element of the same name found
  ''' directly under the reply's root; Item returns Nothing when no such child exists, and that
  ''' Nothing goes straight to the constructor.
  ''' </summary>
  Friend Function ReadDeviceUsage(ByVal strDeviceName As String) As DeviceUsage

    Return New DeviceUsage(QueryInfo(strDeviceName, "DeviceUsage").DocumentElement.Item("DeviceUsage"))

  End Function

  ''' <summary>
  ''' Same as the driver overload, but the section arrives as an HTTP GET through QueryInfo's Uri
  ''' overload.
  ''' </summary>
  Friend Function ReadDeviceUsage(ByVal uDeviceUri As Uri, ByRef wcClient As WebClient) As DeviceUsage

    Return New DeviceUsage(QueryInfo(uDeviceUri, wcClient, "DeviceUsage").DocumentElement.Item("DeviceUsage"))

  End Function

  Friend Function ReadDeviceCapabilities(ByVal strDeviceName As String) As DeviceCapabilities

    Return New DeviceCapabilities(QueryInfo(strDeviceName, "DeviceCapabilities").DocumentElement.Item("DeviceCapabilities"))

  End Function

  Friend Function ReadDeviceCapabilities(ByVal uDeviceUri As Uri, ByRef wcClient As WebClient) As DeviceCapabilities

    Return New DeviceCapabilities(QueryInfo(uDeviceUri, wcClient, "DeviceCapabilities").DocumentElement.Item("DeviceCapabilities"))

  End Function

  Friend Function ReadDeviceStatus(ByVal strDeviceName As String) As DeviceStatus

    Return New DeviceStatus(QueryInfo(strDeviceName, "DeviceStatus").DocumentElement.Item("DeviceStatus"))

  End Function

  Friend Function ReadDeviceStatus(ByVal uDeviceUri As Uri, ByRef wcClient As WebClient) As DeviceStatus

    Return New DeviceStatus(QueryInfo(uDeviceUri, wcClient, "DeviceStatus").DocumentElement.Item("DeviceStatus"))

  End Function

  ''' <summary>
  ''' Reads a serial from a card through the driver and returns Nothing when ReturnMsg does not
  ''' begin with "00". The reply must contain a CommandStatus element with a ReturnMsg descendant;
  ''' otherwise SelectSingleNode gives Nothing and the InnerText access throws.
  ''' </summary>
  Friend Function GetDeviceImageSafeSerial(ByVal strDeviceName As String) As String

    Dim msResult As MICR_STATUS
    Dim strReturnXML As String = Nothing
    Dim docResultDoc As New XmlDocument
    Dim strReturnMessage As String

    msResult = MTMICRSendCommand(strDeviceName, "MSRCommand=000103" & vbCr, strReturnXML) : HandleError(msResult)
    docResultDoc.XmlResolver = Nothing
    docResultDoc.LoadXml(strReturnXML)
    strReturnMessage = docResultDoc.DocumentElement.SelectSingleNode("CommandStatus//ReturnMsg").InnerText.Trim

    ' The two characters after "00" give the serial length in hex, and each following pair of hex
    ' digits is one character code.
    If strReturnMessage.StartsWith("00") Then 'Do we have a valid card present? 
      Dim intSerialLength As Integer = Integer.Parse(strReturnMessage.Substring(2, 2), Globalization.NumberStyles.HexNumber)
      Dim strSerialNumber As String = ""
      For i As Integer = 0 To intSerialLength - 1
        ' Example: a ReturnMsg of "0008" followed by 16 hex digits gives intSerialLength 8 and
        ' eight characters read from offsets 4, 6, 8 and on up to 18.
        strSerialNumber &= Chr(Integer.Parse(strReturnMessage.Substring(4 + (i * 2), 2), Globalization.NumberStyles.HexNumber))
      Next
      ' Only the first seven characters are returned; a decoded serial shorter than seven
      ' characters makes Substring throw ArgumentOutOfRangeException.
      Return strSerialNumber.Substring(0, 7)
    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Turns the options into a UTF-8 XML command string, runs the scan through the driver and wraps
  ''' the root of the reply in a ProcessResult.
  ''' </summary>
  Friend Function DeviceProcessDocument(ByVal strDeviceName As String, ByVal options As DocumentProcess) As ProcessResult

    Dim msResult As MICR_STATUS
    Dim strProcessResult As String = Nothing
    Dim strOptionsCommand As String
    Dim docOptionsXML As New XmlDocument
    Dim docProcessResult As New XmlDocument
    Dim xwWriter As XmlWriter
    Dim msBuffer As New MemoryStream

    Try
      'Compile the options DOMDocument into a command string
      xwWriter = New XmlTextWriter(msBuffer, Encoding.UTF8)
      'Do not allow access to external resources
      docOptionsXML.XmlResolver = Nothing
      'The compile method expects an empty XML document as a parameter
      docOptionsXML.AppendChild(options.Compile(docOptionsXML))
      docOptionsXML.PreserveWhitespace = False
      ' Normalize merges adjacent text nodes so the saved command has one text node per element.
      docOptionsXML.Normalize()
      docOptionsXML.Save(xwWriter)
      xwWriter.Flush()
      ' Flush must come before ToArray, or text still buffered in the writer would be missing from
      ' the command string.
      strOptionsCommand = Encoding.UTF8.GetString(msBuffer.ToArray)
    Finally
      If msBuffer IsNot Nothing Then msBuffer.Dispose()
    End Try

    'Send the process scan command to the device with the generated command string.
    'This call may take a while to return, leaving the function blocked during process execution.
    msResult = MTMICRProcessCheck(strDeviceName, strOptionsCommand, strProcessResult)
    HandleError(msResult)

    docProcessResult.XmlResolver = Nothing
    ' The reply is trimmed first, since LoadXml fails on leading white space before an XML
    ' declaration.
    docProcessResult.LoadXml(strProcessResult.Trim)
    Return New ProcessResult(docProcessResult.DocumentElement)

  End Function

  ''' <summary>
  ''' Builds the same command string as the driver overload and sends it as the body of an HTTP
  ''' upload to the scan endpoint.
  ''' </summary>
  Friend Function DeviceProcessDocument(ByVal uDeviceUri As Uri, ByRef wcClient As WebClient, ByVal options As DocumentProcess) As ProcessResult

    Dim strXMLString As String
    Dim strOptionsCommand As String
    Dim docOptionsXML As New XmlDocument
    Dim docProcessResult As New XmlDocument
    Dim xwWriter As XmlWriter
    Dim msBuffer As New MemoryStream

    Try
      'Compile the options DOMDocument into a command string
      xwWriter = New XmlTextWriter(msBuffer, Encoding.UTF8)
      'Do not allow access to external resources
      docOptionsXML.XmlResolver = Nothing
      'The compile method expects an empty XML document as a parameter
      docOptionsXML.AppendChild(options.Compile(docOptionsXML))
      docOptionsXML.PreserveWhitespace = False
      docOptionsXML.Normalize()
      docOptionsXML.Save(xwWriter)
      xwWriter.Flush()
      strOptionsCommand = Encoding.UTF8.GetString(msBuffer.ToArray)
    Finally
      If msBuffer IsNot Nothing Then msBuffer.Dispose()
    End Try

    ' The relative part starts with "/", so it replaces the whole path of uDeviceUri: a base whose
    ' path is /a/b keeps only its scheme, host and port before /excella?DeviceScan is added.
    strXMLString = wcClient.UploadString(New Uri(uDeviceUri, New Uri("/excella?DeviceScan", UriKind.Relative)), strOptionsCommand)
    docProcessResult.XmlResolver = Nothing
    ' Unlike the driver overload, the reply is loaded without Trim.
    docProcessResult.LoadXml(strXMLString)
    Return New ProcessResult(docProcessResult.DocumentElement)

  End Function

  ''' <summary>
  ''' The driver fills bytImage; uintImageSize is passed through to MTMICRGetImage and the buffer is
  ''' returned as the driver left it.
  ''' </summary>
  Friend Function DeviceDownloadImage(ByVal strDeviceName As String, ByVal strImageURL As String, ByVal uintImageSize As UInteger) As Byte()

    Dim msResult As MICR_STATUS
    Dim bytImage As Byte() = Nothing
    msResult = MTMICRGetImage(strDeviceName, strImageURL, bytImage, uintImageSize)
    HandleError(msResult)

    Return bytImage

  End Function

  ''' <summary>
  ''' strImageURL must be a relative reference, since an absolute one makes the relative Uri
  ''' constructor throw; a value starting with "/" replaces the base path, one without it resolves
  ''' against that path.
  ''' </summary>
  Friend Function DeviceDownloadImage(ByVal uDeviceUri As Uri, ByRef wcClient As WebClient, ByVal strImageURL As String, ByVal uintImageSize As UInteger) As Byte()

    Return wcClient.DownloadData(New Uri(uDeviceUri, New Uri(strImageURL, UriKind.Relative)))

  End Function

#End Region

#Region " Internal Utility Functions "

  ''' <summary>
  ''' Fetches one named information section through the driver and returns it as a document; callers
  ''' pick the element of the same name under the root.
  ''' </summary>
  Private Function QueryInfo(ByVal strDeviceName As String, ByVal strInfoName As String) As XmlDocument

    Dim msResult As MICR_STATUS
    Dim strReturnXML As String = Nothing
    Dim docReturnXML As XmlDocument

    msResult = MTMICRQueryInfo(strDeviceName, strInfoName, strReturnXML)
    HandleError(msResult)

    docReturnXML = New XmlDocument
    docReturnXML.XmlResolver = Nothing
    docReturnXML.LoadXml(strReturnXML.Trim)
    Return docReturnXML

  End Function

  Private Function QueryInfo(ByVal uDeviceUri As Uri, ByRef wcClient As WebClient, ByVal strInfoName As String) As XmlDocument

    Dim strReturnXML As String
    Dim docReturnXML As XmlDocument

    ' strInfoName is appended to the query string as given, so the section name reaches the device
    ' exactly as the driver overload would send it.
    strReturnXML = wcClient.DownloadString(New Uri(uDeviceUri, New Uri("/excella?DeviceInformation=" & strInfoName, UriKind.Relative)))
    docReturnXML = New XmlDocument
    docReturnXML.XmlResolver = Nothing
    docReturnXML.LoadXml(strReturnXML.Trim)
    Return docReturnXML

  End Function

#End Region

#Region " Parser Methods "

  ''' <summary>
  ''' Only the exact, case-sensitive string "T" gives True; anything else, including an empty string
  ''' or Nothing, gives False.
  ''' </summary>
  Friend Function ParseTrueFalse(ByVal strValue As String) As Boolean

    Return (strValue = "T")

  End Function

  ''' <summary>
  ''' Like every Parse function below, matching is exact and case-sensitive, and a value with no
  ''' Case falls off the end of the function, so VB returns the enum's default value, the member
  ''' equal to zero, with no error.
  ''' </summary>
  Friend Function ParseFrontBackCaps(ByVal strValue As String) As FrontBackCaps

    Select Case strValue
      Case "NONE" : Return FrontBackCaps.None
      Case "FRONT" : Return FrontBackCaps.Front
      Case "BACK" : Return FrontBackCaps.Back
      Case "BOTH" : Return FrontBackCaps.Both
    End Select

  End Function

  Friend Function ParseDeviceState(ByVal strValue As String) As DeviceState

    Select Case strValue
      Case "ONLINE" : Return DeviceState.Online
      Case "ERROR" : Return DeviceState.Error
    End Select

  End Function

  Friend Function ParseFeederState(ByVal strValue As String) As FeederState

    Select Case strValue
      Case "NOTSUP" : Return FeederState.NotSupported
      Case "EMPTY" : Return FeederState.Empty
      Case "DOCPRESENT" : Return FeederState.DocumentPresent
    End Select

  End Function

  Friend Function ParseLampState(ByVal strValue As String) As LampState

    Select Case strValue
      Case "OK" : Return LampState.Ok
      Case "NOTSUP" : Return LampState.NotSupported
      Case "DIM" : Return LampState.Dim
      Case "FAILED" : Return LampState.Failed
    End Select

  End Function

  Friend Function ParseInkState(ByVal strValue As String) As InkState

    Select Case strValue
      Case "EMPTY" : Return InkState.Empty
      Case "NOTSUP" : Return InkState.NotSupported
      Case "LOW" : Return InkState.Low
      Case "OK" : Return InkState.Ok
    End Select

  End Function

  Friend Function ParsePathState(ByVal strValue As String) As PathState

    Select Case strValue
      Case "OK" : Return PathState.Ok
      Case "ERROR" : Return PathState.Error
    End Select

  End Function

  Friend Function ParsePrinterCartState(ByVal strValue As String) As PrinterCartState

    Select Case strValue
      Case "NONE" : Return PrinterCartState.None
      Case "PRESENT" : Return PrinterCartState.Present
    End Select

  End Function

  Friend Function ParseRTCBattState(ByVal strValue As String) As RTCBattState

    Select Case strValue
      Case "OK" : Return RTCBattState.Ok
      Case "LOW" : Return RTCBattState.Low
      Case "NOTSUP" : Return RTCBattState.NotSupported
    End Select

  End Function

  Friend Function ParseScanCalibState(ByVal strValue As String) As ScanCalibState

    Select Case strValue
      Case "NONE" : Return ScanCalibState.None
      Case "FACTORY" : Return ScanCalibState.Factory
      Case "USER" : Return ScanCalibState.User
      Case "ERROR" : Return ScanCalibState.Error
    End Select

  End Function

  Friend Function ParseSensorCalibState(ByVal strValue As String) As SensorCalibState

    Select Case strValue
      Case "NONE" : Return SensorCalibState.None
      Case "FACTORY" : Return SensorCalibState.Factory
      Case "ERROR" : Return SensorCalibState.Error
    End Select

  End Function

  Friend Function ParseAccessGuideState(ByVal strValue As String) As AccessGuideState

    Select Case strValue
      Case "UNKNOWN" : Return AccessGuideState.Unknown
      Case "LATCHED" : Return AccessGuideState.Latched
      Case "UNLATCHED" : Return AccessGuideState.Unlatched
    End Select

  End Function

  Friend Function ParseUsbSpeedState(ByVal strValue As String) As UsbSpeedState

    Select Case strValue
      Case "HI" : Return UsbSpeedState.High
      Case "LOW" : Return UsbSpeedState.Low
    End Select

  End Function

  ''' <summary>
  ''' ENGLISH maps to Imperial, the inverse of GetDocumentUnits.
  ''' </summary>
  Friend Function ParseDocumentUnits(ByVal strValue As String) As DocumentUnits

    Select Case strValue
      Case "ENGLISH" : Return DocumentUnits.Imperial
      Case "METRIC" : Return DocumentUnits.Metric
    End Select

  End Function

  Friend Function ParseMICRFont(ByVal strValue As String) As MICRFont

    Select Case strValue
      Case "E13B" : Return MICRFont.E13B
      Case "CMC7" : Return MICRFont.CMC7
    End Select

  End Function

  Friend Function ParseCardType(ByVal strValue As String) As CardType

    Select Case strValue
      Case "NONE" : Return CardType.None
      Case "ISO" : Return CardType.ISO
      Case "CADL" : Return CardType.CaDL
      Case "AAMVA" : Return CardType.AAMVA
    End Select

  End Function

  Friend Function ParseTrackStatus(ByVal strValue As String) As TrackStatus

    Select Case strValue
      Case "NONE" : Return TrackStatus.None
      Case "OK" : Return TrackStatus.OK
      Case "ERROR" : Return TrackStatus.Error
    End Select

  End Function

#End Region

#Region " Compiler Methods "

  ''' <summary>
  ''' Each Get function maps a defined enum member to its device keyword and throws ExcellaException
  ''' with MICR_ST_BAD_DATA for any other value, such as an integer cast to the enum.
  ''' </summary>
  Friend Function GetTransferMethod(ByVal tmMethod As TransferMethod) As String

    Select Case tmMethod
      Case TransferMethod.HTTP : Return "HTTP"
      Case TransferMethod.FTP : Return "FTP"
      Case Else
        Throw New ExcellaException("Unknown Application.TransferMethod value (" & tmMethod & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetDocumentUnits(ByVal duUnits As DocumentUnits) As String

    Select Case duUnits
      Case DocumentUnits.Imperial : Return "ENGLISH"
      Case DocumentUnits.Metric : Return "METRIC"
      Case Else
        Throw New ExcellaException("Unknown Application.DocumentUnits value (" & duUnits & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetReadMICR(ByVal rmRead As ProcessReadMICR) As String

    Select Case rmRead
      Case ProcessReadMICR.E13B : Return "E13B"
      Case ProcessReadMICR.CMC7 : Return "CMC7"
      Case ProcessReadMICR.All : Return "ALL"
      ' None is sent as NO, not NONE, and the same holds in GetEndorse.
      Case ProcessReadMICR.None : Return "NO"
      Case Else
        Throw New ExcellaException("Unknown Process.ReadMICR value (" & rmRead & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetEndorse(ByVal peEndorse As ProcessEndorse) As String

    Select Case peEndorse
      Case ProcessEndorse.None : Return "NO"
      Case ProcessEndorse.Back : Return "BACK"
      Case ProcessEndorse.Front : Return "FRONT"
      Case ProcessEndorse.Both : Return "BOTH"
      Case Else
        Throw New ExcellaException("Unknown Process.Endorse value (" & peEndorse & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetDocFeed(ByVal pdfFeed As ProcessDocumentFeed) As String

    Select Case pdfFeed
      Case ProcessDocumentFeed.Manual : Return "MANUAL"
      Case ProcessDocumentFeed.Autofeed : Return "AUTOFEED"
      Case ProcessDocumentFeed.IDCard : Return "ID"
      Case ProcessDocumentFeed.MagStripe : Return "MSR"
      ' Any is sent as ALL, the same keyword GetReadMICR uses for All.
      Case ProcessDocumentFeed.Any : Return "ALL"
      Case Else
        Throw New ExcellaException("Unknown Process.DocumentFeed value (" & pdfFeed & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetPrintFont(ByVal pfFont As PrintFont) As String

    Select Case pfFont
      Case PrintFont.Small : Return "INTFONT1"
      Case PrintFont.Large : Return "INTFONT2"
      Case Else
        Throw New ExcellaException("Unknown PrintFont value (" & pfFont & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetPrintStyle(ByVal psStyle As PrintStyle) As String

    Select Case psStyle
      Case PrintStyle.Bold : Return "BOLD"
      Case PrintStyle.Normal : Return "NORMAL"
      Case PrintStyle.Wide : Return "WIDE"
      Case Else
        Throw New ExcellaException("Unknown PrintStyle value (" & psStyle & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetImageColor(ByVal icColor As ImageColor) As String

    Select Case icColor
      Case ImageColor.Monochrome : Return "BW"
      Case ImageColor.Greyscale : Return "GRAY8"
      Case ImageColor.Color : Return "COL24"
      Case Else
        Throw New ExcellaException("Unknown ImageColor value (" & icColor & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetImageResolution(ByVal irRes As ImageResolution) As String

    Select Case irRes
      Case ImageResolution.Low : Return "100x100"
      Case ImageResolution.High : Return "200x200"
      Case Else
        Throw New ExcellaException("Unknown ImageColor value (" & irRes & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetImageCompression(ByVal icComp As ImageCompression) As String

    Select Case icComp
      Case ImageCompression.Group4 : Return "GROUP4"
      Case ImageCompression.Jpeg : Return "JPEG"
      Case ImageCompression.None : Return "NONE"
      Case Else
        Throw New ExcellaException("Unknown ImageCompression value (" & icComp & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetImageFileType(ByVal iftType As ImageFileType) As String

    Select Case iftType
      Case ImageFileType.Tiff : Return "TIF"
      Case ImageFileType.Jpeg : Return "JPG"
      Case ImageFileType.Bmp : Return "BMP"
      Case Else
        Throw New ExcellaException("Unknown ImageFileType value (" & iftType & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

  Friend Function GetImageSide(ByVal isSide As ImageSide) As String

    Select Case isSide
      Case ImageSide.Front : Return "FRONT"
      Case ImageSide.Back : Return "BACK"
      Case Else
        Throw New ExcellaException("Unknown ImageSide value (" & isSide & ")", MICR_STATUS.MICR_ST_BAD_DATA)
    End Select

  End Function

#End Region

  ''' <summary>
  ''' The returned element belongs to xdDocument but is not attached anywhere; the caller must
  ''' append it. Assigning to the function name sets the return value.
  ''' </summary>
  Friend Function CreateTextElement(ByVal strName As String, ByVal strValue As String, ByVal xdDocument As XmlDocument) As XmlElement

    CreateTextElement = xdDocument.CreateElement(strName)
    CreateTextElement.AppendChild(xdDocument.CreateTextNode(strValue))

  End Function

End Module
