' Bundles the four option groups that one scan request needs and turns them into a DeviceSettings
' XML element. Each Shared preset constructs a fresh value from ApplicationOptions.Default,
' Printing.Default and one ProcessOptions member. Its ImageSettings comes from GetDefaultWithImage
' with one or two ImageOptions members, except MagStripe, which takes ImageSettings.Default. A
' caller can take a preset, change any public field, and then pass the value to Compile. Compile
' asks each group to compile itself into the same XmlDocument.
Imports System.Xml

''' <summary>
''' Being a Structure, assigning or passing it copies the four fields. Editing a copy taken from a
''' preset does not change the next read of that preset, because each Get builds a new value.
''' </summary>
Public Structure DocumentProcess

    ''' <summary>
    ''' Single-sided check presets pair CheckFront with one front image option. The double-sided
    ''' ones pair CheckFrontAndBack with a front and a back option of the same colour and file type,
    ''' for example ColorJpegFrontHighRes with ColorJpegBackHighRes.
    ''' </summary>
    Public Shared ReadOnly Property ColorCheckJpegFront() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFront, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorJpegFrontHighRes))
        End Get
    End Property

    ''' <summary>
    ''' GetDefaultWithImage gets one ImageOptions member for a single-sided preset and two for a
    ''' double-sided one.
    ''' </summary>
    Public Shared ReadOnly Property ColorCheckJpegFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorJpegFrontHighRes, ImageOptions.ColorJpegBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GrayCheckJpegFront() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFront, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyJpegFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GrayCheckJpegFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyJpegFrontHighRes, ImageOptions.GreyJpegBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property ColorCheckBitmapFront() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFront, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorBitmapFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property ColorCheckBitmapFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorBitmapFrontHighRes, ImageOptions.ColorBitmapBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GrayCheckBitmapFront() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFront, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyBitmapFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GrayCheckBitmapFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyBitmapFrontHighRes, ImageOptions.GreyBitmapBackHighRes))
        End Get
    End Property

    ''' <summary>
    ''' The mono presets are the only ones that use the TIFF image options. No colour or grey TIFF
    ''' preset is defined.
    ''' </summary>
    Public Shared ReadOnly Property MonoCheckTiffFront() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFront, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.MonoTiffFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property MonoCheckTiffFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.CheckFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.MonoTiffFrontHighRes, ImageOptions.MonoTiffBackHighRes))
        End Get
    End Property

    ''' <summary>
    ''' ID card presets use ProcessOptions.IDCard and request a front image only. They cover the
    ''' same five colour and file-type pairings as the single-sided check presets.
    ''' </summary>
    Public Shared ReadOnly Property ColorIDJpeg() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.IDCard, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorJpegFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GrayIDJpeg() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.IDCard, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyJpegFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property ColorIDBitmap() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.IDCard, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorBitmapFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GrayIDBitmap() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.IDCard, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyBitmapFrontHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property MonoIDTiff() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.IDCard, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.MonoTiffFrontHighRes))
        End Get
    End Property

    ''' <summary>
    ''' Asks for no image option of its own and passes ImageSettings.Default unchanged.
    ''' </summary>
    Public Shared ReadOnly Property MagStripe() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.MagStripe, Printing.Default, ImageSettings.Default)
        End Get
    End Property

    ''' <summary>
    ''' Every preset using AnyFrontAndBack is double-sided. Each pairs front and back options of one
    ''' colour and file type.
    ''' </summary>
    Public Shared ReadOnly Property ColorAllJpegFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.AnyFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorJpegFrontHighRes, ImageOptions.ColorJpegBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GreyAllJpegFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.AnyFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyJpegFrontHighRes, ImageOptions.GreyJpegBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property ColorAllBitmapFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.AnyFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.ColorBitmapFrontHighRes, ImageOptions.ColorBitmapBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property GreyAllBitmapFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.AnyFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.GreyBitmapFrontHighRes, ImageOptions.GreyBitmapBackHighRes))
        End Get
    End Property

    Public Shared ReadOnly Property MonoAllTiffFrontAndBack() As DocumentProcess
        Get
            Return New DocumentProcess(ApplicationOptions.Default, ProcessOptions.AnyFrontAndBack, Printing.Default, ImageSettings.GetDefaultWithImage(ImageOptions.MonoTiffFrontHighRes, ImageOptions.MonoTiffBackHighRes))
        End Get
    End Property

    ''' <summary>
    ''' A value made with the parameterless constructor that every Structure has leaves these fields
    ''' at their type defaults. Compile still calls Compile on each of them.
    ''' </summary>
    Public Application As ApplicationOptions
    Public Process As ProcessOptions
    Public Printing As Printing
    Public Images As ImageSettings

    ''' <summary>
    ''' Stores the four groups as given, without checking them. Each parameter shares its field's
    ''' name, so Me selects the field.
    ''' </summary>
    Public Sub New(ByVal Application As ApplicationOptions, ByVal Process As ProcessOptions, ByVal Printing As Printing, ByVal Images As ImageSettings)
        Me.Application = Application
        Me.Process = Process
        Me.Printing = Printing
        Me.Images = Images
    End Sub

    ''' <summary>
    ''' The returned element is created by xdDocument but not attached to it, so the caller must
    ''' append it. Each child is built by its group's Compile with the same xdDocument. AppendChild
    ''' needs this, because a node can only be appended inside the document that created it.
    ''' Children appear in the fixed order Application, Process, Printing, Images.
    ''' </summary>
    Friend Function Compile(ByVal xdDocument As XmlDocument) As XmlElement
        Dim xeResult As XmlElement = xdDocument.CreateElement("DeviceSettings")
        xeResult.AppendChild(Application.Compile(xdDocument))
        xeResult.AppendChild(Process.Compile(xdDocument))
        xeResult.AppendChild(Printing.Compile(xdDocument))
        xeResult.AppendChild(Images.Compile(xdDocument))
        Return xeResult
    End Function

End Structure
