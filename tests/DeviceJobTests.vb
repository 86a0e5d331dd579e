Imports System.Security.Cryptography

''' <summary>
''' One test a job through ControllerDeviceInterface, run on the driver stand-in and again on the
''' HTTP stand-in. Each test gets its scanner open and closes it afterwards.
''' </summary>
Public MustInherit Class DeviceJobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance, so each test opens and closes this device once. A test that
    ''' closes it itself must reopen it before it ends, because Dispose closes it again.
    ''' </summary>
    Protected ReadOnly cdiDevice As ControllerDeviceInterface

    ''' <summary>
    ''' The device is opened before any test body runs, so every test can call it straight away. A
    ''' device that cannot be opened makes the test fail during construction.
    ''' </summary>
    Protected Sub New(ByVal cdiDevice As ControllerDeviceInterface)
        Me.cdiDevice = cdiDevice
        cdiDevice.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cdiDevice.Close()
    End Sub

    <Fact>
    Public Sub UsageCountsEachScan()
        ' The counters are compared as before-and-after differences, so scans from earlier tests
        ' on the same device do not affect the result.
        Dim duBefore As DeviceUsage = cdiDevice.ReadDeviceUsage()
        cdiDevice.ProcessDocument(DocumentProcess.GrayCheckJpegFront)
        cdiDevice.ProcessDocument(DocumentProcess.MagStripe)
        Dim duAfter As DeviceUsage = cdiDevice.ReadDeviceUsage()
        ' Both scans count as documents. Only the cheque preset adds to ChecksRead and only the
        ' magnetic stripe adds to CardsRead, so counts of 10/4/3 must become 12/5/4.
        Assert.Equal(duBefore.DocsRead + 2UI, duAfter.DocsRead)
        Assert.Equal(duBefore.ChecksRead + 1UI, duAfter.ChecksRead)
        Assert.Equal(duBefore.CardsRead + 1UI, duAfter.CardsRead)
    End Sub

    <Fact>
    Public Sub CapabilitiesAreRead()
        Dim dcCapabilities As DeviceCapabilities = cdiDevice.ReadDeviceCapabilities()
        Assert.True(dcCapabilities.MICR)
        Assert.Equal(FrontBackCaps.Both, dcCapabilities.Image)
        Assert.Equal("EXC001", dcCapabilities.MachineType)
        ' Exactly ten digits are required here; SerialIsTheUnitSerialCutToSeven takes the first
        ' seven of them.
        Assert.Matches("^\d{10}$", dcCapabilities.UnitSerialNumber)
    End Sub

    <Fact>
    Public Sub StatusIsRead()
        Dim dsStatus As DeviceStatus = cdiDevice.ReadDeviceStatus()
        Assert.Equal(DeviceState.Online, dsStatus.State)
        Assert.Equal(SensorCalibState.Factory, dsStatus.SensorCalibStatus)
        Assert.Equal(PrinterCartState.Present, dsStatus.BackPrinter)
        Assert.Equal(UsbSpeedState.High, dsStatus.UsbSpeed)
    End Sub

    <Fact>
    Public Sub ScanReturnsEveryPartAndTwoImages()
        Dim dpOptions As DocumentProcess = DocumentProcess.ColorCheckJpegFrontAndBack
        ' The units are changed before the scan, so the DocUnits assertion shows the requested
        ' setting came back in the document result.
        dpOptions.Application.DocumentUnits = DocumentUnits.Metric
        Dim prResult As ProcessResult = cdiDevice.ProcessDocument(dpOptions)
        Assert.Equal(0UI, prResult.CommandStatus.ReturnCode)
        Assert.Equal(DeviceState.Online, prResult.DeviceStatus.State)
        Assert.Equal(DocumentUnits.Metric, prResult.DocInfo.DocUnits)
        Assert.Equal(152UI, prResult.DocInfo.DocWidth)
        Assert.Equal(MICRFont.E13B, prResult.DocInfo.MICRFont)
        ' The MICR line must be T, nine digits, T, ten digits, U, then four digits.
        Assert.Matches("^T\d{9}T\d{10}U\d{4}$", prResult.DocInfo.MICRRaw)
        Assert.Equal(2UI, prResult.ImagesInfo.NumImages)
        ' Each image URL ends with its position and side: the first is the front and the second is
        ' the back.
        Assert.EndsWith("_1_FRONT.JPG", prResult.ImagesInfo.Images(0).ImageURL)
        Assert.EndsWith("_2_BACK.JPG", prResult.ImagesInfo.Images(1).ImageURL)
        Assert.Equal(4096UI, prResult.ImagesInfo.Images(1).ImageSize)
        ' Forty uppercase hex characters is the length of a SHA-1 digest.
        ' DownloadedImagesMatchTheirEntries compares it with Convert.ToHexString, which also
        ' produces uppercase.
        Assert.Matches("^[0-9A-F]{40}$", prResult.ImagesInfo.Images(1).SHAKey)
    End Sub

    <Fact>
    Public Sub DownloadedImagesMatchTheirEntries()
        Dim prResult As ProcessResult = cdiDevice.ProcessDocument(DocumentProcess.MonoCheckTiffFrontAndBack)
        For Each iiImage As ImageInfo In prResult.ImagesInfo.Images
            Dim bytImage As Byte() = cdiDevice.DownloadImage(iiImage)
            ' ImageSize is unsigned, so it is converted with CInt to compare against the array
            ' length.
            Assert.Equal(CInt(iiImage.ImageSize), bytImage.Length)
            Assert.Equal(iiImage.SHAKey, Convert.ToHexString(SHA1.HashData(bytImage)))
        Next
    End Sub

End Class

''' <summary>
''' This variant opens the scanner by one of the names that EnumDevices returns.
''' </summary>
Public Class DriverJobTests
    Inherits DeviceJobTests

    Public Sub New()
        MyBase.New(New ControllerDeviceInterface("EXCELLA.EXC001"))
    End Sub

    <Fact>
    Public Sub ListsMatchingDevicesTrimmed()
        ' The list must contain exactly these two names, in this order, with nothing around them.
        Assert.Equal({"EXCELLA.EXC001", "STX.STX002"}, ControllerDeviceInterface.EnumDevices())
    End Sub

    <Fact>
    Public Sub CloseEndsTheSession()
        cdiDevice.Close()
        Assert.Equal(MICR_STATUS.MICR_ST_DEVICE_NOT_OPEN, Assert.Throws(Of ExcellaException)(Function() cdiDevice.ReadDeviceStatus()).Status)
        ' The device is reopened so that Dispose finds it open, as it does after every other test.
        cdiDevice.Open()
    End Sub

    <Fact>
    Public Sub UnknownDeviceIsNotFound()
        ' The error appears from the construct-and-open call as DEVICE_NOT_FOUND, with its fixed
        ' message.
        Dim exError As ExcellaException = Assert.Throws(Of ExcellaException)(Sub() Call New ControllerDeviceInterface("EXCELLA.EXC999").Open())
        Assert.Equal(MICR_STATUS.MICR_ST_DEVICE_NOT_FOUND, exError.Status)
        Assert.Equal("Device not found.", exError.Message)
    End Sub

    <Fact>
    Public Sub CallBeforeOpenIsRefused()
        ' This instance is never opened, so the scan call is refused.
        Dim exError As ExcellaException = Assert.Throws(Of ExcellaException)(Function() New ControllerDeviceInterface("STX.STX002").ProcessDocument(DocumentProcess.MagStripe))
        Assert.Equal(MICR_STATUS.MICR_ST_DEVICE_NOT_OPEN, exError.Status)
    End Sub

    <Fact>
    Public Sub SerialIsTheUnitSerialCutToSeven()
        ' For example, a unit serial of 0123456789 must give 0123456.
        Assert.Equal(cdiDevice.ReadDeviceCapabilities().UnitSerialNumber.Substring(0, 7), cdiDevice.GetImageSafeSerial())
    End Sub

    <Fact>
    Public Sub MagStripeScanReturnsTheCardAndNoImages()
        Dim prResult As ProcessResult = cdiDevice.ProcessDocument(DocumentProcess.MagStripe)
        Assert.Equal(CardType.ISO, prResult.MSRInfo.CardType)
        Assert.StartsWith("%B", prResult.MSRInfo.TrackData1)
        Assert.Equal(TrackStatus.OK, prResult.MSRInfo.TrackStatus2)
        Assert.Equal(TrackStatus.None, prResult.MSRInfo.TrackStatus3)
        ' A card scan leaves the MICR line as Nothing and returns an image list that is empty, not
        ' Nothing.
        Assert.Null(prResult.DocInfo.MICRRaw)
        Assert.Empty(prResult.ImagesInfo.Images)
    End Sub

    <Fact>
    Public Sub ImageNotInTheLastScanIsNotFound()
        ' This entry is built by hand and names an image that no scan in this test produced, so
        ' the download is refused.
        Dim iiMissing As New ImageInfo
        iiMissing.ImageURL = "/images/0_1_FRONT.JPG"
        iiMissing.ImageSize = 4096
        Assert.Equal(MICR_STATUS.MICR_ST_IMAGE_NOT_FOUND, Assert.Throws(Of ExcellaException)(Function() cdiDevice.DownloadImage(iiMissing)).Status)
    End Sub

End Class

''' <summary>
''' The class fixture creates one ScannerServer for all tests in this class, while the device is
''' still opened and closed per test.
''' </summary>
Public Class NetworkJobTests
    Inherits DeviceJobTests
    Implements IClassFixture(Of ScannerServer)

    Public Sub New(ByVal ssServer As ScannerServer)
        MyBase.New(New ControllerDeviceInterface(ssServer.Uri))
    End Sub

    <Fact>
    Public Sub SerialHasNoNetworkForm()
        ' Over the network, GetImageSafeSerial is refused rather than returning a value.
        Assert.Equal(MICR_STATUS.MICR_ST_FUNCTION_NOT_SUPPORTED, Assert.Throws(Of ExcellaException)(Function() cdiDevice.GetImageSafeSerial()).Status)
    End Sub

End Class

''' <summary>
''' Starts the HTTP stand-in on a free loopback port for the network tests, and stops it after.
''' </summary>
Public Class ScannerServer
    Implements IDisposable

    Public ReadOnly Uri As Uri
    Private ReadOnly prServer As Process

    Public Sub New()
        ' Binding to port 0 lets the system choose a free port. The listener is stopped to release
        ' that port before the server process binds it.
        Dim tlListener As New TcpListener(IPAddress.Loopback, 0)
        tlListener.Start()
        Dim intPort As Integer = CType(tlListener.LocalEndpoint, IPEndPoint).Port
        tlListener.Stop()
        ' The server script is expected in the test output folder and takes the port as its only
        ' argument.
        prServer = Process.Start("python3", {Path.Combine(AppContext.BaseDirectory, "mtmicr_http.py"), CStr(intPort)})
        Uri = New Uri("http://127.0.0.1:" & intPort & "/")
        ' The loop tries to connect up to 100 times, 100 ms apart, which is about ten seconds. The
        ' first successful connection returns; if none succeeds, the constructor still returns and
        ' the failure shows on the first request.
        For intTry As Integer = 1 To 100
            Try
                Using tcClient As New TcpClient("127.0.0.1", intPort)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and then waited for, so it has exited before disposal finishes.
        prServer.Kill()
        prServer.WaitForExit()
    End Sub

End Class
