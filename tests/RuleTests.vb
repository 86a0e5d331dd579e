''' <summary>
''' The rules that every job rests on: a driver status becomes an ExcellaException, and the scan
''' settings compile to the device's keywords.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub KnownCodesRaiseTheirMessageAndStatus()
        ' Record.Exception returns Nothing when no exception is thrown, so an OK status must raise
        ' nothing.
        Assert.Null(Record.Exception(Sub() HandleError(MICR_STATUS.MICR_ST_OK)))
        Dim exError As ExcellaException = Assert.Throws(Of ExcellaException)(Sub() HandleError(MICR_STATUS.MICR_ST_DEVICE_NOT_OPEN))
        Assert.Equal("Device not open.", exError.Message)
        Assert.Equal(MICR_STATUS.MICR_ST_DEVICE_NOT_OPEN, exError.Status)
        ' The pair whose names cross between the enum and the handler.
        Assert.Equal("Invalid data.", Assert.Throws(Of ExcellaException)(Sub() HandleError(MICR_STATUS.MICR_ST_INVALID_DATA)).Message)
        ' This checks the other half of the crossed pair, so each message is tied to its own
        ' status value.
        Assert.Equal("Bad data.", Assert.Throws(Of ExcellaException)(Sub() HandleError(MICR_STATUS.MICR_ST_BAD_DATA)).Message)
    End Sub

    <Fact>
    Public Sub UnknownCodeNamesItsNumber()
        ' The value 999 is not a defined member. The message reports it in parentheses, and Status
        ' keeps the raw value.
        Dim exError As ExcellaException = Assert.Throws(Of ExcellaException)(Sub() HandleError(CType(999, MICR_STATUS)))
        Assert.Equal("Unknown error code (999)", exError.Message)
        Assert.Equal(CType(999, MICR_STATUS), exError.Status)
    End Sub

    ''' <summary>
    ''' The tag order matches the keyword strings in PresetsCompileToTheDeviceKeywords. Keywords
    ''' reads only the first intCount of these tags.
    ''' </summary>
    Private Shared ReadOnly strTags() As String = {"Transfer", "DocUnits", "ReadMICR", "Endorse", "DocFeed", "PrintFont", "PrintStyle", "Number",
                                                   "ImageColor1", "Resolution1", "Compression1", "FileType1", "ImageSide1"}

    ''' <summary>
    ''' Each preset is compiled into a new XmlDocument, and the inner text of the first element of
    ''' each tag is joined with spaces. If a tag is missing, the indexer yields Nothing and reading
    ''' InnerText throws.
    ''' </summary>
    Private Shared Function Keywords(ByVal dpOptions As DocumentProcess, ByVal intCount As Integer) As String
        Dim xeSettings As XmlElement = dpOptions.Compile(New XmlDocument)
        Return String.Join(" ", strTags.Take(intCount).Select(Function(strTag) xeSettings.GetElementsByTagName(strTag)(0).InnerText))
    End Function

    <Fact>
    Public Sub PresetsCompileToTheDeviceKeywords()
        Assert.Equal("HTTP ENGLISH ALL NO MANUAL INTFONT1 NORMAL 2 COL24 200x200 JPEG JPG FRONT", Keywords(DocumentProcess.ColorCheckJpegFrontAndBack, 13))
        ' The front-and-back preset has a second image, whose side is read separately from the
        ' thirteen tags above.
        Assert.Equal("BACK", DocumentProcess.ColorCheckJpegFrontAndBack.Compile(New XmlDocument).GetElementsByTagName("ImageSide2")(0).InnerText)
        Assert.Equal("HTTP ENGLISH NO NO ID INTFONT1 NORMAL 1 GRAY8 200x200 NONE BMP FRONT", Keywords(DocumentProcess.GrayIDBitmap, 13))
        Assert.Equal("HTTP ENGLISH ALL NO ALL INTFONT1 NORMAL 2 BW 200x200 GROUP4 TIF FRONT", Keywords(DocumentProcess.MonoAllTiffFrontAndBack, 13))
        ' Only eight tags are read because the card preset requests 0 images, so no image tags are
        ' checked.
        Assert.Equal("HTTP ENGLISH NO NO MSR INTFONT1 NORMAL 0", Keywords(DocumentProcess.MagStripe, 8))
    End Sub

    <Fact>
    Public Sub ValueOutsideTheEnumRaisesBadData()
        Dim dpOptions As DocumentProcess = DocumentProcess.ColorCheckJpegFront
        ' The value 7 lies outside ImageColor. Compile refuses it with BAD_DATA and a message
        ' naming the enum and the value.
        dpOptions.Images.Images(0).Color = CType(7, ImageColor)
        Dim exError As ExcellaException = Assert.Throws(Of ExcellaException)(Sub() dpOptions.Compile(New XmlDocument))
        Assert.Equal(MICR_STATUS.MICR_ST_BAD_DATA, exError.Status)
        Assert.Equal("Unknown ImageColor value (7)", exError.Message)
    End Sub

End Class
