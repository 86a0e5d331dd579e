''' <summary>
''' Runs each job once against the first scanner on the driver or, given its http:// Uri, against a
''' scanner on the network: status, capabilities, usage, serial number (driver only), a cheque
''' scan, and the download of its images into the program's folder.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim cdiDevice As ControllerDeviceInterface

        If args.Length > 0 Then
            cdiDevice = New ControllerDeviceInterface(New Uri(args(0)))
        Else
            Dim lstDevices As List(Of String) = ControllerDeviceInterface.EnumDevices()
            Console.WriteLine("Devices: " & String.Join(", ", lstDevices))
            If lstDevices.Count = 0 Then Return
            cdiDevice = New ControllerDeviceInterface(lstDevices(0))
        End If

        cdiDevice.Open()
        Dim dsStatus As DeviceStatus = cdiDevice.ReadDeviceStatus()
        Console.WriteLine("Status: " & dsStatus.State.ToString & ", path " & dsStatus.Path.ToString & ", USB " & dsStatus.UsbSpeed.ToString)
        Dim dcCapabilities As DeviceCapabilities = cdiDevice.ReadDeviceCapabilities()
        Console.WriteLine("Capabilities: " & dcCapabilities.MachineType & ", unit serial " & dcCapabilities.UnitSerialNumber & ", MICR " & dcCapabilities.MICR & ", ID scan " & dcCapabilities.IDScan)
        Dim duUsage As DeviceUsage = cdiDevice.ReadDeviceUsage()
        Console.WriteLine("Usage: " & duUsage.DocsRead & " documents, " & duUsage.ChecksRead & " cheques")
        If args.Length = 0 Then Console.WriteLine("Serial: " & cdiDevice.GetImageSafeSerial())

        Dim prResult As ProcessResult = cdiDevice.ProcessDocument(DocumentProcess.ColorCheckJpegFrontAndBack)
        Console.WriteLine("MICR line: " & prResult.DocInfo.MICRRaw)
        For Each iiImage As ImageInfo In prResult.ImagesInfo.Images
            Dim strFile As String = Path.Combine(AppContext.BaseDirectory, Path.GetFileName(iiImage.ImageURL))
            File.WriteAllBytes(strFile, cdiDevice.DownloadImage(iiImage))
            Console.WriteLine("Image: " & iiImage.ImageURL & ", " & iiImage.ImageSize & " bytes, saved to " & strFile)
        Next
        cdiDevice.Close()
    End Sub

End Module
