Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Codes have no explicit values, so they count up from 0 in declaration order and MICR_ST_OK is 0.
''' Inserting or reordering a member shifts the number of every member after it.
''' </summary>
Public Enum MICR_STATUS As UInteger
    MICR_ST_OK                          'DESC:Success' >
    MICR_ST_UNKNOWN_ERROR               'DESC:Unknown error' >
    MICR_ST_BAD_PARAMETER               'DESC:Bad parameter passed to a function' >
    MICR_ST_PENDING                     'DESC:Pending' >
    MICR_ST_FAILED                      'DESC:Failed' >
    MICR_ST_OVERFLOW                    'DESC:Overflow' >
    MICR_ST_DEVICE_NOT_FOUND            'DESC:Device not found' >
    MICR_ST_ACCESS_DENIED               'DESC:Access denied' >
    MICR_ST_DEVICE_NOT_RESPONDING       'DESC:Device not responding' >
    MICR_ST_DEVICE_NOT_READY            'DESC:Device not ready' >
    MICR_ST_HOPPER_EMPTY                'DESC:Hopper empty' >
    MICR_ST_FILE_COPY_ERROR             'DESC:File copy error' >
    MICR_ST_DEVICE_PROCESS_ERROR        'DESC:Error occured during a device invoked process' >
    MICR_ST_IMAGE_NOT_SPECIFIED         'DESC:Image not specified' >
    MICR_ST_IMAGE_NOT_FOUND             'DESC:Image not found' >
    MICR_ST_NO_CHECKS_PRESENT           'DESC:No checks present' >
    MICR_ST_NOT_ENOUGH_MEMORY           'DESC:Not enough memory' >
    MICR_ST_KEY_NOT_FOUND               'DESC:Key not found' >
    MICR_ST_SECTION_NOT_FOUND           'DESC:Section not found' >
    MICR_ST_INVALID_SECTION             'DESC:Invalid section' >
    MICR_ST_INVALID_DATA                'DESC:Invalid data' >
    MICR_ST_FUNCTION_NOT_SUPPORTED      'DESC:Function not supported' >
    MICR_ST_MEMORY_ALLOCATION_PROBLEM   'DESC:Memory allocation problem' >
    MICR_ST_REQUEST_TIMEDOUT            'DESC:Request timed out' >
    MICR_ST_QUERY_DATA_LENGTH_ERROR     'DESC:Query data length error' >
    MICR_ST_DEVICE_CONNECTION_ERROR     'DESC:Device connection error' >
    MICR_ST_DEVICE_NOT_OPEN             'DESC:Device not open' >
    MICR_ST_ERR_GET_DOM_POINTER         'DESC:Error getting dom pointer' >
    MICR_ST_ERR_LOAD_XML                'DESC:Error loading xml' >
    MICR_ST_KEY_NUMBER_NOT_FOUND        'DESC:Key number not found' >
    MICR_ST_ERR_INTERNET_CONNECT        'DESC:Error connecting to the internet' >
    MICR_ST_ERR_HTTP_OPEN_REQUEST       'DESC:Error opening http request' >
    MICR_ST_ERR_HTTP_SEND_REQUEST       'DESC:Error sending http request' >
    MICR_ST_ERR_CREATE_EVENT            'DESC:Error creating event' >
    MICR_ST_ERR_DOM_CREATE_NODE         'DESC:Error creating node' >
    MICR_ST_ERR_DOM_QUERY_INTERFACE     'DESC:Error querying interface' >
    MICR_ST_ERR_DOM_ADD_KEY             'DESC:Error adding key' >
    MICR_ST_ERR_DOM_APPEND_CHILD        'DESC:Error appending child' >
    MICR_ST_ERR_DOM_GET_DOCUMENT_ELEMENT 'DESC:Error getting document element' >
    MICR_ST_ERR_DOM_GET_XML             'DESC:Error getting xml' >
    MICR_ST_ERR_DOM_GET_ITEM            'DESC:Error getting item' >
    MICR_ST_ERR_DOM_GET_CHILD_NODES     'DESC:Error getting child nodes' >
    MICR_ST_ERR_DOM_GET_BASE_NAME       'DESC:Error getting base name' >
    MICR_ST_ERR_DOM_GET_LENGTH          'DESC:Error getting length' >
    MICR_ST_ERR_DOM_GET_ELEMENT_BY_TAG_NAME 'DESC:Error getting element by tag name' >
    MICR_ST_ERR_DOM_GET_TEXT            'DESC:Error getting text' >
    MICR_ST_ERR_DOM_PUT_TEXT            'DESC:Error putting text' >
    MICR_ST_ERR_HTTP_QUERY_INFO         'DESC:Error querying info' >
    MICR_ST_INSUFFICIENT_DATA           'DESC:Insufficient data' >
    MICR_ST_BAD_HTTP_CONNECTION         'DESC:Bad Http connection' >
    MICR_ST_CONTENT_ZERO_LENGTH         'DESC:Content zero length' >
    MICR_ST_BAD_DEVICE_NAME             'DESC:Bad device name' >
    MICR_ST_BAD_DATA                    'DESC:Bad data' >
    MICR_ST_BAD_SECTION_NAME            'DESC:Bad section name' >
    MICR_ST_BAD_KEY_NAME                'DESC:Bad key name' >
    MICR_ST_BAD_VALUE_BUFFER            'DESC:Bad value buffer' >
    MICR_ST_BAD_BUFFER_LENGTH           'DESC:Bad buffer length' >
    MICR_ST_BAD_QUERY_PARM              'DESC:Bad query parameter' >
    MICR_ST_BAD_IMAGE_NAME              'DESC:Bad image name' >
    MICR_ST_BAD_BUFFER                  'DESC:Bad buffer' >
    MICR_ST_BAD_BUFFER_SIZE             'DESC:Bad buffer size' >
    MICR_ST_CONNECT_REQUEST_TIMEDOUT    'DESC:Connect request timed out'>
    MICR_ST_INSUFFICIENT_DISKSPACE      'DESC:Insufficient space on disk'>
    MICR_ST_MSXML_NOT_FOUND             'DESC:MSXML is not installed - XML parsing not possible'>
    MICR_ST_QUERY_CONTENT_ERROR         'DESC:Error determining http content'>
    MICR_ST_ERR_INTERNET_CONNECTION     'DESC:Internet may not be connected'>
    MICR_ST_BAD_DEVICE_IP_OR_DOMAIN_NAME        'DESC:Check your connection or check device IP/domain address.'>
End Enum

Public Enum DocumentUnits As UInteger
    Metric
    Imperial
End Enum

Public Enum MICRFont As UInteger
    E13B
    CMC7
End Enum

Public Enum CardType As UInteger
    None
    ISO
    CaDL
    AAMVA
End Enum

''' <summary>
''' None is 0, so a track whose status element is absent from a reply reads as None.
''' </summary>
Public Enum TrackStatus As UInteger
    None
    OK
    [Error]
End Enum

Public Enum DeviceState As UInteger
    [Error]
    Online
End Enum

Public Enum PathState As UInteger
    [Error]
    Ok
End Enum

Public Enum InkState As UInteger
    NotSupported
    Empty
    Low
    Ok
End Enum

Public Enum SensorCalibState As UInteger
    None
    Factory
    [Error]
End Enum

Public Enum ScanCalibState As UInteger
    None
    Factory
    User
    [Error]
End Enum

Public Enum PrinterCartState As UInteger
    None
    Present
End Enum

''' <summary>
''' These values are set explicitly and are not in declaration order (Ok is 1, Dim is 2, Failed is
''' 3). A new member needs its own explicit value.
''' </summary>
Public Enum LampState As UInteger
    NotSupported = 0
    Failed = 3
    [Dim] = 2
    Ok = 1
End Enum

Public Enum AccessGuideState As UInteger
    Unknown
    Unlatched
    Latched
End Enum

Public Enum RTCBattState As UInteger
    NotSupported
    Low
    Ok
End Enum

Public Enum UsbSpeedState As UInteger
    Low
    High
End Enum

Public Enum FrontBackCaps As UInteger
    None
    Front
    Back
    Both
End Enum

Public Enum FeederState As UInteger
    NotSupported
    Empty
    DocumentPresent
End Enum

Public Enum TransferMethod As UInteger
    HTTP 'DESC:HTTP PUT method' >
    FTP ' DESC:FTP Put method' >
End Enum

''' <summary>
''' This enum and the ones after it up to PrintFont have no As clause, so they are Integer-based
''' while the others are UInteger.
''' </summary>
Public Enum ImageSide
    Front
    Back
End Enum

Public Enum ImageColor
    Monochrome
    Greyscale
    Color
End Enum

Public Enum ImageCompression
    None
    JPEG
    Group4
End Enum

Public Enum ImageFileType
    Bmp
    Jpeg
    Tiff
End Enum

Public Enum ImageResolution
    Low
    High
End Enum

Public Enum ProcessDocumentFeed
    Manual
    Autofeed
    IDCard
    MagStripe
    Any
End Enum

Public Enum ProcessEndorse As UInteger
    None
    Front
    Back
    Both
End Enum

Public Enum PrintStyle
    Normal
    Bold
    Wide
End Enum

Public Enum PrintFont
    Small
    Large
End Enum

Public Enum ProcessReadMICR As UInteger
    None
    E13B
    CMC7
    All
End Enum

''' <summary>
''' One numbered key error from a reply. The constructor is Friend, so only this assembly builds
''' filled-in instances.
''' </summary>
Public Structure KVError
    Public ErrorNo As UInt32
    Public ErrorValue As String

    Friend Sub New(ByVal uintNumber As UInteger, ByVal strValue As String)
        Me.ErrorNo = uintNumber
        Me.ErrorValue = strValue
    End Sub
End Structure

Public Structure CommandStatus
    Public BadData As String
    Public CheckDS As Boolean
    Public ResponseType As String
    Public ReturnCode As UInt32
    Public ReturnMsg As String
    Public ErrorCount As UInt32
    Public Errors As List(Of KVError)

    ''' <summary>
    ''' Reads the direct children of a reply element by name. Unknown names are ignored and missing
    ''' ones keep their default. Every child node must be an element, because each one is cast to
    ''' XmlElement.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)

        For Each xeCurrent As XmlElement In xeElement

            Select Case xeCurrent.Name
                Case "BadData"
                    Me.BadData = xeCurrent.InnerText
                Case "CheckDS"
                    Me.CheckDS = ParseTrueFalse(xeCurrent.InnerText)
                Case "ResponseType"
                    Me.ResponseType = xeCurrent.InnerText
                Case "KVErrCnt"
                    ' UInt32.Parse throws on text that is empty, negative, non-numeric or above
                    ' 4294967295.
                    Me.ErrorCount = UInt32.Parse(xeCurrent.InnerText)
                Case "ReturnCode"
                    Me.ReturnCode = UInt32.Parse(xeCurrent.InnerText)
                Case "ReturnMsg"
                    Me.ReturnMsg = xeCurrent.InnerText
            End Select


        Next

        ' The list is built after the loop so that KVErrCnt is known wherever it appears among the
        ' children.
        Me.Errors = New List(Of KVError)
        ' ErrorCount minus 1 is computed as Long, so a count of 0 gives a bound of -1 and the loop
        ' is skipped rather than wrapping around.
        For intIndex As Integer = 0 To CInt(Me.ErrorCount - 1)
            ' Names are 1-based. A count of 2 reads KVErrCode1/KVErrVal1 and KVErrCode2/KVErrVal2.
            ' Each named pair must exist, or the missing element yields Nothing and reading
            ' InnerText throws.
            Me.Errors.Add(New KVError(UInt32.Parse(xeElement("KVErrCode" & (intIndex + 1)).InnerText), xeElement("KVErrVal" & (intIndex + 1)).InnerText))
        Next
    End Sub

End Structure

Public Structure DocumentInfo
    Public DocUnits As DocumentUnits
    Public DocHeight, DocWidth As UInt32
    Public MICRFont As MICRFont
    Public MICRRaw As String

    ''' <summary>
    ''' Document size, units and raw MICR line, filled from child elements by name. Fields whose
    ''' element is absent stay at 0 or Nothing.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)

        For Each xeCurrent As XmlElement In xeElement

            Select Case xeCurrent.Name
                Case "DocUnits"
                    DocUnits = ParseDocumentUnits(xeCurrent.InnerText)
                Case "DocHeight"
                    DocHeight = UInt32.Parse(xeCurrent.InnerText)
                Case "DocWidth"
                    DocWidth = UInt32.Parse(xeCurrent.InnerText)
                Case "MICRFont"
                    MICRFont = ParseMICRFont(xeCurrent.InnerText)
                Case "MICRRaw"
                    MICRRaw = xeCurrent.InnerText
            End Select
        Next

    End Sub
End Structure

Public Structure MSRInfo
    Public CardType As CardType
    Public MagnePrintData As String
    Public MagnePrintStatus As String
    Public TrackData1 As String
    Public TrackData2 As String
    Public TrackData3 As String
    Public TrackStatus1 As TrackStatus
    Public TrackStatus2 As TrackStatus
    Public TrackStatus3 As TrackStatus

    ''' <summary>
    ''' Card swipe data. Fields whose element is absent stay Nothing or None.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)

        For Each xeCurrent As XmlElement In xeElement

            Select Case xeCurrent.Name
                ' The card type arrives in an element named Number.
                Case "Number"
                    Me.CardType = ParseCardType(xeCurrent.InnerText)
                Case "MPData"
                    Me.MagnePrintData = xeCurrent.InnerText
                Case "MPStatus"
                    Me.MagnePrintStatus = xeCurrent.InnerText
                Case "TrackData1"
                    Me.TrackData1 = xeCurrent.InnerText
                Case "TrackData2"
                    Me.TrackData2 = xeCurrent.InnerText
                Case "TrackData3"
                    Me.TrackData3 = xeCurrent.InnerText
                Case "TrackStatus1"
                    Me.TrackStatus1 = ParseTrackStatus(xeCurrent.InnerText)
                Case "TrackStatus2"
                    Me.TrackStatus2 = ParseTrackStatus(xeCurrent.InnerText)
                Case "TrackStatus3"
                    Me.TrackStatus3 = ParseTrackStatus(xeCurrent.InnerText)
            End Select
           
        Next

    End Sub
End Structure

''' <summary>
''' One image entry. The constructor is Friend, so instances with values come from this assembly.
''' </summary>
Public Structure ImageInfo
    Public SHAKey As String
    Public ImageSize As UInt32
    Public ImageURL As String

    Friend Sub New(ByVal strSHAKey As String, ByVal uintImageSize As UInteger, ByVal strImageURL As String)
        Me.SHAKey = strSHAKey
        Me.ImageSize = uintImageSize
        Me.ImageURL = strImageURL
    End Sub
End Structure

''' <summary>
''' NumImages and Images are set separately. Nothing in this structure ties NumImages to
''' Images.Length.
''' </summary>
Public Structure ImagesInfo
    Public NumImages As UInt32
    Public Images() As ImageInfo
End Structure

''' <summary>
''' Groups the parts of one process reply. Each part is a value copy, so changing a field here does
''' not touch any other result.
''' </summary>
Public Structure ProcessResult
    Public CommandStatus As CommandStatus
    Public DeviceStatus As DeviceStatus
    Public DocInfo As DocumentInfo
    Public ImagesInfo As ImagesInfo
    Public MSRInfo As MSRInfo

    ''' <summary>
    ''' Builds each part from the root's child of the same name. A part absent from the reply
    ''' keeps its default. Image entries are named ImageURLn, ImageSizen and SHAKeyn, with n
    ''' counted from 1 up to Number.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)

        For Each xeCurrent As XmlElement In xeElement

            Select Case xeCurrent.Name
                Case "CommandStatus"
                    Me.CommandStatus = New CommandStatus(xeCurrent)
                Case "DeviceStatus"
                    Me.DeviceStatus = New DeviceStatus(xeCurrent)
                Case "DocInfo"
                    Me.DocInfo = New DocumentInfo(xeCurrent)
                Case "MSRInfo"
                    Me.MSRInfo = New MSRInfo(xeCurrent)
                Case "ImagesInfo"
                    Me.ImagesInfo.NumImages = UInt32.Parse(xeCurrent("Number").InnerText)
                    ReDim Me.ImagesInfo.Images(CInt(Me.ImagesInfo.NumImages) - 1)
                    For intIndex As Integer = 0 To CInt(Me.ImagesInfo.NumImages) - 1
                        Me.ImagesInfo.Images(intIndex) = New ImageInfo(xeCurrent("SHAKey" & (intIndex + 1)).InnerText, UInt32.Parse(xeCurrent("ImageSize" & (intIndex + 1)).InnerText), xeCurrent("ImageURL" & (intIndex + 1)).InnerText)
                    Next
            End Select

        Next

    End Sub
End Structure

''' <summary>
''' The native MTMICR driver. Every function returns the driver's status untouched. A native call
''' that fills a buffer takes the buffer's size in and gives the size written back; the Friend
''' wrapper of the same name makes the buffer for the caller.
''' </summary>
Friend Module modMTMICR

    Private Const DEVICE_NAME_SIZE As Integer = 256
    Private Const XML_BUFFER_SIZE As Integer = 65536

    <DllImport("MTMICR", CharSet:=CharSet.Ansi)>
    Friend Function MTMICROpenDevice(ByVal strDeviceName As String) As MICR_STATUS
    End Function

    <DllImport("MTMICR", CharSet:=CharSet.Ansi)>
    Friend Function MTMICRCloseDevice(ByVal strDeviceName As String) As MICR_STATUS
    End Function

    <DllImport("MTMICR", EntryPoint:="MTMICRGetDevice", CharSet:=CharSet.Ansi)>
    Private Function NativeGetDevice(ByVal intIndex As Integer, ByVal sbDevice As StringBuilder, ByRef uintSize As UInteger) As MICR_STATUS
    End Function

    <DllImport("MTMICR", EntryPoint:="MTMICRQueryInfo", CharSet:=CharSet.Ansi)>
    Private Function NativeQueryInfo(ByVal strDeviceName As String, ByVal strInfoName As String, ByVal sbReturnXML As StringBuilder, ByRef uintSize As UInteger) As MICR_STATUS
    End Function

    <DllImport("MTMICR", EntryPoint:="MTMICRSendCommand", CharSet:=CharSet.Ansi)>
    Private Function NativeSendCommand(ByVal strDeviceName As String, ByVal strCommand As String, ByVal sbReturnXML As StringBuilder, ByRef uintSize As UInteger) As MICR_STATUS
    End Function

    <DllImport("MTMICR", EntryPoint:="MTMICRProcessCheck", CharSet:=CharSet.Ansi)>
    Private Function NativeProcessCheck(ByVal strDeviceName As String, ByVal strOptions As String, ByVal sbResult As StringBuilder, ByRef uintSize As UInteger) As MICR_STATUS
    End Function

    <DllImport("MTMICR", EntryPoint:="MTMICRGetImage", CharSet:=CharSet.Ansi)>
    Private Function NativeGetImage(ByVal strDeviceName As String, ByVal strImageURL As String, <Out> ByVal bytImage As Byte(), ByRef uintSize As UInteger) As MICR_STATUS
    End Function

    Friend Function MTMICRGetDevice(ByVal intIndex As Integer, ByRef strDevice As String) As MICR_STATUS
        Dim sbDevice As New StringBuilder(DEVICE_NAME_SIZE)
        MTMICRGetDevice = NativeGetDevice(intIndex, sbDevice, CUInt(DEVICE_NAME_SIZE))
        strDevice = sbDevice.ToString
    End Function

    Private Delegate Function XMLCall(ByVal strDeviceName As String, ByVal strArgument As String, ByVal sbReturnXML As StringBuilder, ByRef uintSize As UInteger) As MICR_STATUS

    ''' <summary>
    ''' Makes the reply buffer for a native call that answers in XML.
    ''' </summary>
    Private Function CallForXML(ByVal xcCall As XMLCall, ByVal strDeviceName As String, ByVal strArgument As String, ByRef strReturnXML As String) As MICR_STATUS
        Dim sbReturnXML As New StringBuilder(XML_BUFFER_SIZE)
        CallForXML = xcCall(strDeviceName, strArgument, sbReturnXML, CUInt(XML_BUFFER_SIZE))
        strReturnXML = sbReturnXML.ToString
    End Function

    Friend Function MTMICRQueryInfo(ByVal strDeviceName As String, ByVal strInfoName As String, ByRef strReturnXML As String) As MICR_STATUS
        Return CallForXML(AddressOf NativeQueryInfo, strDeviceName, strInfoName, strReturnXML)
    End Function

    Friend Function MTMICRSendCommand(ByVal strDeviceName As String, ByVal strCommand As String, ByRef strReturnXML As String) As MICR_STATUS
        Return CallForXML(AddressOf NativeSendCommand, strDeviceName, strCommand, strReturnXML)
    End Function

    Friend Function MTMICRProcessCheck(ByVal strDeviceName As String, ByVal strOptions As String, ByRef strResult As String) As MICR_STATUS
        Return CallForXML(AddressOf NativeProcessCheck, strDeviceName, strOptions, strResult)
    End Function

    ''' <summary>
    ''' uintImageSize is the size that the scan reported for the image; the array is cut to the
    ''' size that the driver wrote.
    ''' </summary>
    Friend Function MTMICRGetImage(ByVal strDeviceName As String, ByVal strImageURL As String, ByRef bytImage As Byte(), ByVal uintImageSize As UInteger) As MICR_STATUS
        ReDim bytImage(CInt(uintImageSize) - 1)
        MTMICRGetImage = NativeGetImage(strDeviceName, strImageURL, bytImage, uintImageSize)
        ReDim Preserve bytImage(CInt(uintImageSize) - 1)
    End Function

End Module

''' <summary>
''' The public entry to one scanner: attached through the native driver by its device name, or on
''' the network by its Uri. Each member calls the form of modDeviceInterface that fits how the
''' instance was made.
''' </summary>
Public Class ControllerDeviceInterface

    Private ReadOnly strDeviceName As String
    Private ReadOnly uDeviceUri As Uri
    Private wcClient As WebClient

    ''' <summary>
    ''' Lists the scanners attached through the native driver.
    ''' </summary>
    Public Shared Function EnumDevices() As List(Of String)
        Return DeviceEnumDevices()
    End Function

    Public Sub New(ByVal strDeviceName As String)
        Me.strDeviceName = strDeviceName
    End Sub

    Public Sub New(ByVal uDeviceUri As Uri)
        Me.uDeviceUri = uDeviceUri
    End Sub

    ''' <summary>
    ''' On the network, Open makes the WebClient that every later call goes through.
    ''' </summary>
    Public Sub Open()
        If uDeviceUri Is Nothing Then
            DeviceOpenDevice(strDeviceName)
        Else
            wcClient = New WebClient
        End If
    End Sub

    Public Sub Close()
        If uDeviceUri Is Nothing Then
            DeviceCloseDevice(strDeviceName)
        Else
            wcClient.Dispose()
            wcClient = Nothing
        End If
    End Sub

    Public Function ReadDeviceUsage() As DeviceUsage
        If uDeviceUri Is Nothing Then Return modDeviceInterface.ReadDeviceUsage(strDeviceName)
        Return modDeviceInterface.ReadDeviceUsage(uDeviceUri, wcClient)
    End Function

    Public Function ReadDeviceCapabilities() As DeviceCapabilities
        If uDeviceUri Is Nothing Then Return modDeviceInterface.ReadDeviceCapabilities(strDeviceName)
        Return modDeviceInterface.ReadDeviceCapabilities(uDeviceUri, wcClient)
    End Function

    Public Function ReadDeviceStatus() As DeviceStatus
        If uDeviceUri Is Nothing Then Return modDeviceInterface.ReadDeviceStatus(strDeviceName)
        Return modDeviceInterface.ReadDeviceStatus(uDeviceUri, wcClient)
    End Function

    ''' <summary>
    ''' The serial number has no network form, so a scanner on the network raises
    ''' MICR_ST_FUNCTION_NOT_SUPPORTED.
    ''' </summary>
    Public Function GetImageSafeSerial() As String
        If uDeviceUri IsNot Nothing Then HandleError(MICR_STATUS.MICR_ST_FUNCTION_NOT_SUPPORTED)
        Return GetDeviceImageSafeSerial(strDeviceName)
    End Function

    Public Function ProcessDocument(ByVal options As DocumentProcess) As ProcessResult
        If uDeviceUri Is Nothing Then Return DeviceProcessDocument(strDeviceName, options)
        Return DeviceProcessDocument(uDeviceUri, wcClient, options)
    End Function

    Public Function DownloadImage(ByVal image As ImageInfo) As Byte()
        If uDeviceUri Is Nothing Then Return DeviceDownloadImage(strDeviceName, image.ImageURL, image.ImageSize)
        Return DeviceDownloadImage(uDeviceUri, wcClient, image.ImageURL, image.ImageSize)
    End Function

End Class
