Option Strict On
Option Explicit On
Option Infer Off

Imports System.Xml

''' <summary>
''' Represents usage information for the device.
''' </summary>
Public Structure DeviceUsage
    ''' <summary>
    ''' Returns the number of checks read.
    ''' </summary>
    Public ChecksRead As UInteger

    ''' <summary>
    ''' Returns the number of documents read.
    ''' </summary>
    Public DocsRead As UInteger

    ''' <summary>
    ''' Returns the number of cards processed.
    ''' </summary>
    Public CardsRead As UInteger

    ''' <summary>
    ''' Returns the number of cards scanned.
    ''' </summary>
    Public CardsScanned As UInteger

    ''' <summary>
    ''' Returns the number of hours the device has been operational.
    ''' </summary>
    Public HoursOperational As UInteger

    ''' <summary>
    ''' Returns the number of hours the device has been online.
    ''' </summary>
    Public HoursOnline As UInteger

    ''' <summary>
    ''' Returns the amount of ink that has been used on the front of the document.
    ''' </summary>
    Public FrontInkUsed As UInteger

    ''' <summary>
    ''' Returns the amount of ink that has been used on the back of the document.
    ''' </summary>
    Public BackInkUsed As UInteger

    ''' <summary>
    ''' Each child element is matched by its exact, case-sensitive name. Unknown names are
    ''' skipped, and a field with no matching child keeps its zero default. If a name repeats,
    ''' the last one wins. Every child node must be an element, because the loop casts each
    ''' child to XmlElement and a comment or text node throws InvalidCastException.
    ''' UInteger.Parse throws FormatException on empty or non-numeric text and OverflowException
    ''' on a value below zero or above 4294967295, so one bad counter aborts the whole
    ''' structure.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)
        For Each xeSub As XmlElement In xeElement
            Select Case xeSub.Name
                Case "ChecksRead"
                    ChecksRead = UInteger.Parse(xeSub.InnerText)
                Case "DocsRead"
                    DocsRead = UInteger.Parse(xeSub.InnerText)
                Case "CardsRead"
                    CardsRead = UInteger.Parse(xeSub.InnerText)
                Case "CardsScanned"
                    CardsScanned = UInteger.Parse(xeSub.InnerText)
                ' HoursOn fills HoursOnline and HoursOp fills HoursOperational. The short tags
                ' are easy to swap by mistake.
                Case "HoursOn"
                    HoursOnline = UInteger.Parse(xeSub.InnerText)
                Case "HoursOp"
                    HoursOperational = UInteger.Parse(xeSub.InnerText)
                Case "InkUsed"
                    ' The unprefixed InkUsed tag carries the back-side count, and the front
                    ' side has its own FrontInkUsed tag. DeviceStatus follows the same split
                    ' with Ink and FrontInk, and Printing does so with the endorser tags.
                    BackInkUsed = UInteger.Parse(xeSub.InnerText)
                Case "FrontInkUsed"
                    FrontInkUsed = UInteger.Parse(xeSub.InnerText)
            End Select
        Next
    End Sub
End Structure

''' <summary>
''' Represents the device capabilities.
''' </summary>
Public Structure DeviceCapabilities
    ''' <summary>
    ''' Returns whether the device supports automatic feed.
    ''' </summary>
    Public AutoFeed As Boolean

    ''' <summary>
    ''' Returns what color the device supports for the front and backside of the document.
    ''' </summary>
    Public Color As FrontBackCaps

    ''' <summary>
    ''' Returns whether the device supports endorsement and the number of pockets which can be endorsed.
    ''' </summary>
    Public Endorse As FrontBackCaps

    ''' <summary>
    ''' Returns the firmware version number.
    ''' </summary>
    Public Firmware As String

    ''' <summary>
    ''' Returns whether the device supports ID card scanning.
    ''' </summary>
    Public IDScan As Boolean

    ''' <summary>
    ''' Returns the number of items which can be scanned for the front and back side of the document.
    ''' </summary>
    Public Image As FrontBackCaps

    ''' <summary>
    ''' Returns whether the device supports reading magnetic ink.
    ''' </summary>
    Public MICR As Boolean

    ''' <summary>
    ''' Returns the machine type of the device.
    ''' </summary>
    Public MachineType As String

    ''' <summary>
    ''' Returns whether the device supports reading magnetic stripes.
    ''' </summary>
    Public MagStripe As Boolean

    ''' <summary>
    ''' Returns whether the device is able to print on a magnetic surface.
    ''' </summary>
    Public MagnePrint As Boolean

    ''' <summary>
    ''' Returns the product ID of the device.
    ''' </summary>
    Public PID As UShort

    ''' <summary>
    ''' Returns the number of items which can be stamped for the front and back side of the document.
    ''' </summary>
    Public Stamp As FrontBackCaps

    ''' <summary>
    ''' Returns the USB driver version number.
    ''' </summary>
    Public USBDriver As String

    ''' <summary>
    ''' Returns the unit serial number.
    ''' </summary>
    Public UnitSerialNumber As String

    ''' <summary>
    ''' Returns whether the device supports express endorsement.
    ''' </summary>
    Public ExpressCapable As Boolean

    ''' <summary>
    ''' The matching rules are the same as in DeviceUsage: exact tag names, unknown children
    ''' ignored, the last duplicate wins, and non-element children make the cast throw. String
    ''' fields stay Nothing when their tag is absent, and Boolean and capability fields keep
    ''' their default values.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)
        For Each xeSub As XmlElement In xeElement
            Select Case xeSub.Name
                Case "AutoFeed"
                    AutoFeed = ParseTrueFalse(xeSub.InnerText)
                Case "IDScan"
                    IDScan = ParseTrueFalse(xeSub.InnerText)
                Case "MagStripe"
                    MagStripe = ParseTrueFalse(xeSub.InnerText)
                Case "MagnePrint"
                    MagnePrint = ParseTrueFalse(xeSub.InnerText)
                Case "Endorse"
                    Endorse = ParseFrontBackCaps(xeSub.InnerText)
                Case "Firmware"
                    Firmware = xeSub.InnerText
                Case "Image"
                    Image = ParseFrontBackCaps(xeSub.InnerText)
                ' MICR is filled only from a child named MIRC. A child named MICR matches no
                ' case and is skipped, so this string must keep the reply's tag spelling
                ' exactly.
                Case "MIRC"
                    MICR = ParseTrueFalse(xeSub.InnerText)
                Case "UnitSerialNumber"
                    UnitSerialNumber = xeSub.InnerText
                Case "Stamp"
                    Stamp = ParseFrontBackCaps(xeSub.InnerText)
                Case "Color"
                    Color = ParseFrontBackCaps(xeSub.InnerText)
                Case "MachineType"
                    MachineType = xeSub.InnerText
                Case "USBDriver"
                    USBDriver = xeSub.InnerText
                Case "ExpressCapable"
                    ExpressCapable = ParseTrueFalse(xeSub.InnerText)
            End Select
        Next
    End Sub
End Structure

''' <summary>
''' Represents the current state of the device.
''' </summary>
Public Structure DeviceStatus
    ''' <summary>
    ''' Returns the current state of the device.
    ''' </summary>
    Public State As DeviceState

    ''' <summary>
    ''' Returns the current state of the device's manual feeder.
    ''' </summary>
    Public ManualFeeder As FeederState

    ''' <summary>
    ''' Returns the current state of the device's auto feeder.
    ''' </summary>
    Public AutoFeeder As FeederState

    ''' <summary>
    ''' Returns the current state of the device's ID feeder.
    ''' </summary>
    Public IDFeeder As FeederState

    ''' <summary>
    ''' Returns the current state of the device's first lamp.
    ''' </summary>
    Public Lamp1 As LampState

    ''' <summary>
    ''' Returns the current state of the device's second lamp.
    ''' </summary>
    Public Lamp2 As LampState

    ''' <summary>
    ''' Returns the current state of the ink supply on the front of the document.
    ''' </summary>
    Public FrontInk As InkState

    ''' <summary>
    ''' Returns the current state of the ink supply on the back of the document.
    ''' </summary>
    Public BackInk As InkState

    ''' <summary>
    ''' Returns the current state of the device's document path.
    ''' </summary>
    Public Path As PathState

    ''' <summary>
    ''' Returns the current state of the device's front printer cartridge.
    ''' </summary>
    Public FrontPrinter As PrinterCartState

    ''' <summary>
    ''' Returns the current state of the device's back printer cartridge.
    ''' </summary>
    Public BackPrinter As PrinterCartState

    ''' <summary>
    ''' Returns the current state of the device's real-time clock battery.
    ''' </summary>
    Public RTCBattery As RTCBattState

    ''' <summary>
    ''' Returns the current state of the device's scan calibration.
    ''' </summary>
    Public ScanCalibStatus As ScanCalibState

    ''' <summary>
    ''' Returns the current state of the device's sensor calibration.
    ''' </summary>
    Public SensorCalibStatus As SensorCalibState

    ''' <summary>
    ''' Returns the current state of the device's access guide.
    ''' </summary>
    Public AccessGuide As AccessGuideState

    ''' <summary>
    ''' Returns whether the device is enabled for express endorsement.
    ''' </summary>
    Public ExpressEnabled As Boolean

    ''' <summary>
    ''' Returns the current state of the USB connection.
    ''' </summary>
    Public UsbSpeed As UsbSpeedState

    ''' <summary>
    ''' Returns the number of seconds until the device sends the initialization event.
    ''' </summary>
    Public StartTimeout As UInteger

    ''' <summary>
    ''' Returns the values of the device's sensors.
    ''' </summary>
    Public RawSensorData As UInteger

    ''' <summary>
    ''' The matching rules are the same as in DeviceUsage. Enum fields whose tag is absent keep
    ''' the enum's zero value. StartTimeout and RawSensors throw on text that is not a whole
    ''' number from 0 to 4294967295.
    ''' </summary>
    Friend Sub New(ByVal xeElement As XmlElement)
        For Each xeSub As XmlElement In xeElement
            Select Case xeSub.Name
                Case "State"
                    State = ParseDeviceState(xeSub.InnerText)
                Case "ManualFeeder"
                    ManualFeeder = ParseFeederState(xeSub.InnerText)
                Case "AutoFeeder"
                    AutoFeeder = ParseFeederState(xeSub.InnerText)
                Case "IDFeeder"
                    IDFeeder = ParseFeederState(xeSub.InnerText)
                Case "Lamp1"
                    Lamp1 = ParseLampState(xeSub.InnerText)
                Case "Lamp2"
                    Lamp2 = ParseLampState(xeSub.InnerText)
                ' The unprefixed Ink tag is the back ink state; FrontInk is the front one.
                Case "Ink"
                    BackInk = ParseInkState(xeSub.InnerText)
                Case "FrontInk"
                    FrontInk = ParseInkState(xeSub.InnerText)
                Case "Path"
                    Path = ParsePathState(xeSub.InnerText)
                ' The unprefixed Printer tag is the back cartridge; FrontPrinter is the front
                ' one.
                Case "Printer"
                    BackPrinter = ParsePrinterCartState(xeSub.InnerText)
                Case "FrontPrinter"
                    FrontPrinter = ParsePrinterCartState(xeSub.InnerText)
                Case "RTCBattery"
                    RTCBattery = ParseRTCBattState(xeSub.InnerText)
                Case "ScanCalibStatus"
                    ScanCalibStatus = ParseScanCalibState(xeSub.InnerText)
                ' The reply tag is SnsrCalibStatus, which is not the same spelling as the
                ' field name.
                Case "SnsrCalibStatus"
                    SensorCalibStatus = ParseSensorCalibState(xeSub.InnerText)
                Case "AccessGuide"
                    AccessGuide = ParseAccessGuideState(xeSub.InnerText)
                Case "ExpressEnabled"
                    ExpressEnabled = ParseTrueFalse(xeSub.InnerText)
                Case "USBSpeed"
                    UsbSpeed = ParseUsbSpeedState(xeSub.InnerText)
                Case "StartTimeout"
                    ' StartTimeout is in seconds according to its summary, unlike
                    ' DocumentFeedTimeout in ProcessOptions, which is in milliseconds.
                    StartTimeout = UInteger.Parse(xeSub.InnerText)
                Case "RawSensors"
                    RawSensorData = UInteger.Parse(xeSub.InnerText)
            End Select
        Next
    End Sub
End Structure

''' <summary>
''' Represents the application options for a session.
''' </summary>
Public Structure ApplicationOptions
    ''' <summary>
    ''' Returns or sets the units of document dimensions.
    ''' </summary>
    Public DocumentUnits As DocumentUnits

    ''' <summary>
    ''' Returns or sets the method used to transfer data.
    ''' </summary>
    Public TransferMethod As TransferMethod

    Public Sub New(ByVal DocumentUnits As DocumentUnits, ByVal TransferMethod As TransferMethod)
        Me.DocumentUnits = DocumentUnits
        Me.TransferMethod = TransferMethod
    End Sub

    ''' <summary>
    ''' Builds the Application section inside the caller's document. The returned element is
    ''' created by xdDocument but not attached to it. The caller must append it to a node of
    ''' that same document, because System.Xml rejects a node from another document with
    ''' ArgumentException.
    ''' </summary>
    Friend Function Compile(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeAppOptions As XmlElement = xdDocument.CreateElement("Application")
        xeAppOptions.AppendChild(CreateTextElement("Transfer", GetTransferMethod(TransferMethod), xdDocument))
        xeAppOptions.AppendChild(CreateTextElement("DocUnits", GetDocumentUnits(DocumentUnits), xdDocument))
        Return xeAppOptions
    End Function

    ''' <summary>
    ''' Returns the default settings with the document units set to imperial and the transfer method set to HTTP.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As ApplicationOptions
        Get
            Return New ApplicationOptions(DocumentUnits.Imperial, TransferMethod.HTTP)
        End Get
    End Property
End Structure

''' <summary>
''' Represents the processing options for MICR data and endorsement of the document.
''' </summary>
Public Structure ProcessOptions
    ''' <summary>
    ''' Returns or sets what will be read from the check.
    ''' </summary>
    Public ReadMICR As ProcessReadMICR

    ''' <summary>
    ''' Returns or sets if the device should endorse the check
    ''' </summary>
    Public Endorse As ProcessEndorse

    ''' <summary>
    ''' Returns or sets the feed type for the document.
    ''' </summary>
    Public DocumentFeed As ProcessDocumentFeed

    ''' <summary>
    ''' Returns or sets the number of milliseconds to wait for a document before throwing a timeout exception.
    ''' </summary>
    Public DocumentFeedTimeout As UInteger

    ''' <summary>
    ''' Returns or sets the format code used to process the MICR data.
    ''' </summary>
    Public MICRFormatCode As String

    Public Sub New(ByVal ReadMICR As ProcessReadMICR, ByVal Endorse As ProcessEndorse, ByVal DocumentFeed As ProcessDocumentFeed, ByVal DocumentFeedTimeout As UInteger, ByVal MICRFormatCode As String)
        Me.ReadMICR = ReadMICR
        Me.Endorse = Endorse
        Me.DocumentFeed = DocumentFeed
        Me.DocumentFeedTimeout = DocumentFeedTimeout
        Me.MICRFormatCode = MICRFormatCode
    End Sub

    ''' <summary>
    ''' All five children are always written in this fixed order, even when MICR reading or
    ''' endorsement is None.
    ''' </summary>
    Friend Function Compile(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeProcessOptions As XmlElement = xdDocument.CreateElement("ProcessOptions")
        xeProcessOptions.AppendChild(CreateTextElement("ReadMICR", GetReadMICR(ReadMICR), xdDocument))
        xeProcessOptions.AppendChild(CreateTextElement("Endorse", GetEndorse(Endorse), xdDocument))
        xeProcessOptions.AppendChild(CreateTextElement("DocFeed", GetDocFeed(DocumentFeed), xdDocument))
        ' The timeout is written as plain decimal milliseconds, so 10000 becomes "10000" for a
        ' ten-second wait.
        xeProcessOptions.AppendChild(CreateTextElement("DocFeedTimeout", CStr(DocumentFeedTimeout), xdDocument))
        xeProcessOptions.AppendChild(CreateTextElement("MICRFmtCode", MICRFormatCode, xdDocument))
        Return xeProcessOptions
    End Function

    ''' <summary>
    ''' Returns the process options for reading a front image from a check and throwing an error if the image is not present.
    ''' </summary>
    Public Shared ReadOnly Property CheckFront() As ProcessOptions
        Get
            ' Every preset below uses a 10000 ms timeout and format code "6200". Each property
            ' read returns a new structure, so editing the returned copy never changes the
            ' preset for later callers.
            Return New ProcessOptions(ProcessReadMICR.All, ProcessEndorse.None, ProcessDocumentFeed.Manual, 10000, "6200")
        End Get
    End Property

    ''' <summary>
    ''' Returns the process options for reading a front and back image from a check and throwing an error if the images are not present.
    ''' </summary>
    Public Shared ReadOnly Property CheckFrontAndBack() As ProcessOptions
        Get
            ' These values are identical to CheckFront; changing one preset does not change
            ' the other.
            Return New ProcessOptions(ProcessReadMICR.All, ProcessEndorse.None, ProcessDocumentFeed.Manual, 10000, "6200")
        End Get
    End Property

    ''' <summary>
    ''' Returns the process options for scanning magnetic card data and throwing an error if the data is not present.
    ''' </summary>
    Public Shared ReadOnly Property MagStripe() As ProcessOptions
        Get
            Return New ProcessOptions(ProcessReadMICR.None, ProcessEndorse.None, ProcessDocumentFeed.MagStripe, 10000, "6200")
        End Get
    End Property

    ''' <summary>
    ''' Returns the process options for reading an ID card and throwing an error if the card is not present.
    ''' </summary>
    Public Shared ReadOnly Property IDCard() As ProcessOptions
        Get
            Return New ProcessOptions(ProcessReadMICR.None, ProcessEndorse.None, ProcessDocumentFeed.IDCard, 10000, "6200")
        End Get
    End Property

    ''' <summary>
    ''' Returns the process options for reading an image from a document, card, or check and throwing an error if no document, card, or check is present.
    ''' </summary>
    Public Shared ReadOnly Property AnyFront() As ProcessOptions
        Get
            Return New ProcessOptions(ProcessReadMICR.None, ProcessEndorse.None, ProcessDocumentFeed.Any, 10000, "6200")
        End Get
    End Property

    ''' <summary>
    ''' Returns the process options for reading both images from a document, card, or check and throwing an error if no document, card, or check is present.
    ''' </summary>
    Public Shared ReadOnly Property AnyFrontAndBack() As ProcessOptions
        Get
            ' Unlike AnyFront, this preset sets ReadMICR to All.
            Return New ProcessOptions(ProcessReadMICR.All, ProcessEndorse.None, ProcessDocumentFeed.Any, 10000, "6200")
        End Get
    End Property
End Structure

''' <summary>
''' Holds the message, font and style for one side of the document. The default is an empty
''' message in the small font with normal style.
''' </summary>
Public Structure PrintData
    Public Message As String
    Public Font As PrintFont
    Public Style As PrintStyle

    Public Sub New(ByVal Message As String, ByVal Font As PrintFont, ByVal Style As PrintStyle)
        Me.Message = Message
        Me.Font = Font
        Me.Style = Style
    End Sub

    Public Shared ReadOnly Property [Default]() As PrintData
        Get
            Return New PrintData(String.Empty, PrintFont.Small, PrintStyle.Normal)
        End Get
    End Property
End Structure

''' <summary>
''' Holds the endorsement text for both sides and the print rate, which are compiled into the
''' Endorser section.
''' </summary>
Public Structure Printing
    Public Front As PrintData
    Public Back As PrintData
    Public PrintRate As UInteger

    Public Sub New(ByVal Front As PrintData, ByVal Back As PrintData, ByVal PrintRate As UInteger)
        Me.Front = Front
        Me.Back = Back
        Me.PrintRate = PrintRate
    End Sub

    ''' <summary>
    ''' Back-side values go to the unprefixed tags and front-side values to the tags with Front
    ''' in the name. Data, font and style are written back then front, and PrintRate comes last.
    ''' One element is appended for every field, whatever its value.
    ''' </summary>
    Friend Function Compile(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeEndorser As XmlElement = xdDocument.CreateElement("Endorser")
        xeEndorser.AppendChild(CreateTextElement("PrintData", Back.Message, xdDocument))
        xeEndorser.AppendChild(CreateTextElement("PrintFrontData", Front.Message, xdDocument))
        xeEndorser.AppendChild(CreateTextElement("PrintFont", GetPrintFont(Back.Font), xdDocument))
        xeEndorser.AppendChild(CreateTextElement("PrintFrontFont", GetPrintFont(Front.Font), xdDocument))
        xeEndorser.AppendChild(CreateTextElement("PrintStyle", GetPrintStyle(Back.Style), xdDocument))
        xeEndorser.AppendChild(CreateTextElement("PrintFrontStyle", GetPrintStyle(Front.Style), xdDocument))
        ' PrintRate has no range check here and is written in decimal; the default is 100.
        xeEndorser.AppendChild(CreateTextElement("PrintRate", CStr(PrintRate), xdDocument))
        Return xeEndorser
    End Function

    Public Shared ReadOnly Property [Default]() As Printing
        Get
            ' Both sides use PrintData.Default, so the Endorser section carries empty messages
            ' unless the caller sets them.
            Return New Printing(PrintData.Default, PrintData.Default, 100)
        End Get
    End Property
End Structure

''' <summary>
''' Describes one requested image: its color, resolution, compression, file type and side. Every
''' preset uses high resolution and pairs Bmp with no compression, Tiff with Group4 and Jpeg
''' with JPEG compression.
''' </summary>
Public Structure ImageOptions
    ''' <summary>
    ''' Returns or sets the image color.
    ''' </summary>
    Public Color As ImageColor

    ''' <summary>
    ''' Returns or sets the resolution of the image.
    ''' </summary>
    Public Resolution As ImageResolution

    ''' <summary>
    ''' Returns or sets the compression used for the image.
    ''' </summary>
    Public Compression As ImageCompression

    ''' <summary>
    ''' Returns or sets the type of image file the return data is.
    ''' </summary>
    Public FileType As ImageFileType

    ''' <summary>
    ''' Returns or sets the side of the document the image came from.
    ''' </summary>
    Public Side As ImageSide

    Public Sub New(ByVal Color As ImageColor, ByVal Resolution As ImageResolution, ByVal Compression As ImageCompression, ByVal FileType As ImageFileType, ByVal Side As ImageSide)
        Me.Color = Color
        Me.Resolution = Resolution
        Me.Compression = Compression
        Me.FileType = FileType
        Me.Side = Side
    End Sub

    ''' <summary>
    ''' Obtains the ImageOptions for a color bitmap front image.
    ''' </summary>
    Public Shared ReadOnly Property ColorBitmapFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Color, ImageResolution.High, ImageCompression.None, ImageFileType.Bmp, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a color bitmap back image.
    ''' </summary>
    Public Shared ReadOnly Property ColorBitmapBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Color, ImageResolution.High, ImageCompression.None, ImageFileType.Bmp, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a color Tiff front image.
    ''' </summary>
    Public Shared ReadOnly Property ColorTiffFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Color, ImageResolution.High, ImageCompression.Group4, ImageFileType.Tiff, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a color Tiff back image.
    ''' </summary>
    Public Shared ReadOnly Property ColorTiffBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Color, ImageResolution.High, ImageCompression.Group4, ImageFileType.Tiff, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a color Jpeg front image.
    ''' </summary>
    Public Shared ReadOnly Property ColorJpegFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Color, ImageResolution.High, ImageCompression.JPEG, ImageFileType.Jpeg, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a color Jpeg back image.
    ''' </summary>
    Public Shared ReadOnly Property ColorJpegBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Color, ImageResolution.High, ImageCompression.JPEG, ImageFileType.Jpeg, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a greyscale bitmap front image.
    ''' </summary>
    Public Shared ReadOnly Property GreyBitmapFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Greyscale, ImageResolution.High, ImageCompression.None, ImageFileType.Bmp, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a greyscale bitmap back image.
    ''' </summary>
    Public Shared ReadOnly Property GreyBitmapBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Greyscale, ImageResolution.High, ImageCompression.None, ImageFileType.Bmp, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a greyscale Tiff front image.
    ''' </summary>
    Public Shared ReadOnly Property GreyTiffFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Greyscale, ImageResolution.High, ImageCompression.Group4, ImageFileType.Tiff, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a greyscale Tiff back image.
    ''' </summary>
    Public Shared ReadOnly Property GreyTiffBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Greyscale, ImageResolution.High, ImageCompression.Group4, ImageFileType.Tiff, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a greyscale Jpeg front image.
    ''' </summary>
    Public Shared ReadOnly Property GreyJpegFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Greyscale, ImageResolution.High, ImageCompression.JPEG, ImageFileType.Jpeg, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a greyscale Jpeg back image.
    ''' </summary>
    Public Shared ReadOnly Property GreyJpegBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Greyscale, ImageResolution.High, ImageCompression.JPEG, ImageFileType.Jpeg, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a monochrome bitmap front image.
    ''' </summary>
    Public Shared ReadOnly Property MonoBitmapFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Monochrome, ImageResolution.High, ImageCompression.None, ImageFileType.Bmp, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a monochrome bitmap back image.
    ''' </summary>
    Public Shared ReadOnly Property MonoBitmapBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Monochrome, ImageResolution.High, ImageCompression.None, ImageFileType.Bmp, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a monochrome Tiff front image.
    ''' </summary>
    Public Shared ReadOnly Property MonoTiffFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Monochrome, ImageResolution.High, ImageCompression.Group4, ImageFileType.Tiff, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a monochrome Tiff back image.
    ''' </summary>
    Public Shared ReadOnly Property MonoTiffBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Monochrome, ImageResolution.High, ImageCompression.Group4, ImageFileType.Tiff, ImageSide.Back)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a monochrome Jpeg front image.
    ''' </summary>
    Public Shared ReadOnly Property MonoJpegFrontHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Monochrome, ImageResolution.High, ImageCompression.JPEG, ImageFileType.Jpeg, ImageSide.Front)
        End Get
    End Property

    ''' <summary>
    ''' Obtains the ImageOptions for a monochrome Jpeg back image.
    ''' </summary>
    Public Shared ReadOnly Property MonoJpegBackHighRes() As ImageOptions
        Get
            Return New ImageOptions(ImageColor.Monochrome, ImageResolution.High, ImageCompression.JPEG, ImageFileType.Jpeg, ImageSide.Back)
        End Get
    End Property
End Structure

''' <summary>
''' Holds the image capture settings for a session: the list of images to return, plus the
''' filter, JPEG quality, SHA-1 and scan LED settings that apply to all of them.
''' </summary>
Public Structure ImageSettings
    Public Images() As ImageOptions

    Public MonochromeFilterOffset As Int32
    Public GreyscaleFilterOffset As Int32

    Public GreyscaleJpegQuality As UInt32
    Public ColorJpegQuality As UInt32

    Public CalculateSHA1 As Boolean
    ''' <summary>
    ''' Each LED mask must fit in one byte, from 0 to 255.
    ''' </summary>
    Public FrontScanLEDBitmask As Byte
    Public BackScanLEDBitmask As Byte

    ''' <summary>
    ''' This constructor leaves Images as Nothing. Compile then reports zero images, so images
    ''' must be assigned before the settings describe any capture.
    ''' </summary>
    Public Sub New(ByVal MonochromeFilterOffset As Int32, ByVal GreyscaleFilterOffset As Int32, ByVal GreyscaleJpegQuality As UInt32, ByVal ColorJpegQuality As UInt32, ByVal CalculateSHA1 As Boolean, ByVal FrontScanLEDBitmask As Byte, ByVal BackScanLEDBitmask As Byte)
        Me.MonochromeFilterOffset = MonochromeFilterOffset
        Me.GreyscaleFilterOffset = GreyscaleFilterOffset
        Me.GreyscaleJpegQuality = GreyscaleJpegQuality
        Me.ColorJpegQuality = ColorJpegQuality
        Me.CalculateSHA1 = CalculateSHA1
        Me.FrontScanLEDBitmask = FrontScanLEDBitmask
        Me.BackScanLEDBitmask = BackScanLEDBitmask
    End Sub

    ''' <summary>
    ''' When the caller passes an existing array to the ParamArray, Images holds that same
    ''' array. Later changes to its elements therefore show up in the next Compile. Calling with
    ''' no image arguments gives an empty array, not Nothing.
    ''' </summary>
    Public Sub New(ByVal MonochromeFilterOffset As Int32, ByVal GreyscaleFilterOffset As Int32, ByVal GreyscaleJpegQuality As UInt32, ByVal ColorJpegQuality As UInt32, ByVal CalculateSHA1 As Boolean, ByVal FrontScanLEDBitmask As Byte, ByVal BackScanLEDBitmask As Byte, ByVal ParamArray ImageOptions() As ImageOptions)

        Me.MonochromeFilterOffset = MonochromeFilterOffset
        Me.GreyscaleFilterOffset = GreyscaleFilterOffset
        Me.GreyscaleJpegQuality = GreyscaleJpegQuality
        Me.ColorJpegQuality = ColorJpegQuality
        Me.CalculateSHA1 = CalculateSHA1
        Me.FrontScanLEDBitmask = FrontScanLEDBitmask
        Me.BackScanLEDBitmask = BackScanLEDBitmask
        Me.Images = ImageOptions
    End Sub

    ''' <summary>
    ''' Returns the default settings without any images. The returned settings must be modified or an image will be added fot the application to function correctly.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As ImageSettings
        Get
            ' Default and GetDefaultWithImage share the values 4, 4, 100, 100, no SHA-1 and an
            ' LED mask of &H7 on each side. Keep the two in step when changing either.
            Return New ImageSettings(4, 4, 100, 100, False, &H7, &H7)
        End Get
    End Property

    ''' <summary>
    ''' Returns the default settings with a given array of images.
    ''' </summary>
    Public Shared Function GetDefaultWithImage(ByVal ParamArray ImageOptions() As ImageOptions) As ImageSettings
        Return New ImageSettings(4, 4, 100, 100, False, &H7, &H7, ImageOptions)
    End Function

    ''' <summary>
    ''' Number is written first, followed by five numbered tags per image, counted from 1. For
    ''' two images: Number=2, then ImageColor1, Resolution1, Compression1, FileType1 and
    ''' ImageSide1, then the same five tags ending in 2. The shared settings come after all
    ''' image tags.
    ''' </summary>
    Friend Function Compile(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeImageOptions As XmlElement = xdDocument.CreateElement("ImageOptions")
        Dim i As Int32

        ' Nothing and an empty array both produce Number=0 with no numbered tags.
        If Not Images Is Nothing Then
            xeImageOptions.AppendChild(CreateTextElement("Number", CStr(Images.Length), xdDocument))
            For i = 0 To Images.Length - 1
                xeImageOptions.AppendChild(CreateTextElement("ImageColor" & CStr(i + 1), GetImageColor(Images(i).Color), xdDocument))
                xeImageOptions.AppendChild(CreateTextElement("Resolution" & CStr(i + 1), GetImageResolution(Images(i).Resolution), xdDocument))
                xeImageOptions.AppendChild(CreateTextElement("Compression" & CStr(i + 1), GetImageCompression(Images(i).Compression), xdDocument))
                xeImageOptions.AppendChild(CreateTextElement("FileType" & CStr(i + 1), GetImageFileType(Images(i).FileType), xdDocument))
                xeImageOptions.AppendChild(CreateTextElement("ImageSide" & CStr(i + 1), GetImageSide(Images(i).Side), xdDocument))
            Next
        Else
            xeImageOptions.AppendChild(CreateTextElement("Number", "0", xdDocument))
        End If
        ' FilterB carries the monochrome offset and FilterG the greyscale one. The offsets are
        ' signed, so -3 is written as "-3".
        xeImageOptions.AppendChild(CreateTextElement("FilterB", CStr(MonochromeFilterOffset), xdDocument))
        xeImageOptions.AppendChild(CreateTextElement("FilterG", CStr(GreyscaleFilterOffset), xdDocument))
        ' Color quality is written before greyscale quality, which is the reverse of the
        ' constructor's parameter order. Both are 100 in the defaults, so a swap of these two
        ' would not show there.
        xeImageOptions.AppendChild(CreateTextElement("JPEGQC", CStr(ColorJpegQuality), xdDocument))
        xeImageOptions.AppendChild(CreateTextElement("JPEGQG", CStr(GreyscaleJpegQuality), xdDocument))
        ' The device receives YES or NO here, not the True or False text that CStr gives for a
        ' Boolean.
        xeImageOptions.AppendChild(CreateTextElement("CalculateSHA1", If(CalculateSHA1, "YES", "NO"), xdDocument))
        ' Byte masks are written in decimal, not hex: &H7 becomes "7" and &H1F becomes "31".
        xeImageOptions.AppendChild(CreateTextElement("ScanLED1", CStr(FrontScanLEDBitmask), xdDocument))
        xeImageOptions.AppendChild(CreateTextElement("ScanLED2", CStr(BackScanLEDBitmask), xdDocument))
        Return xeImageOptions
    End Function
End Structure
