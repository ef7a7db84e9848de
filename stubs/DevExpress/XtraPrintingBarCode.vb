' Stand-in for DevExpress (DevExpress.XtraPrinting.BarCode): part of the DevExpress stand-in, written from the
' project's calls. A generator names the symbology that a BarCodeControl is set to; the control draws its text.

Namespace DevExpress.XtraPrinting.BarCode.Native

    ''' <summary>The symbologies, numbered from 1 in the order CStampa lists them (it adds 1 to the stored index).</summary>
    Public Enum BarCodeSymbology
        Codabar = 1
        Code11
        Code128
        Code39
        Code39Extended
        Code93
        Code93Extended
        CodeMSI
        DataBar
        DataMatrix
        DataMatrixGS1
        EAN128
        EAN13
        EAN8
        Industrial2of5
        IntelligentMail
        IntelligentMailPackage
        Interleaved2of5
        ITF14
        Matrix2of5
        PDF417
        PostNet
        QRCode
        UPCA
        UPCE0
        UPCE1
        UPCSupplemental2
        UPCSupplemental5
    End Enum

End Namespace

Namespace DevExpress.XtraPrinting.BarCode

    ''' <summary>
    ''' The generators here carry no settings and encode nothing. DevExpress generators have
    ''' properties of their own, such as CalcCheckSum, and produce the actual bars.
    ''' </summary>
    Public MustInherit Class BarCodeGeneratorBase
    End Class

    Public Class CodabarGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class Code11Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class Code128Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class Code39Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class Code39ExtendedGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class Code93Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class Code93ExtendedGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class CodeMSIGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class DataBarGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class DataMatrixGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class DataMatrixGS1Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class EAN128Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class EAN13Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class EAN8Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class Industrial2of5Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class IntelligentMailGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class IntelligentMailPackageGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class Interleaved2of5Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class ITF14Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class Matrix2of5Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class PDF417Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class PostNetGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class QRCodeGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class UPCAGenerator : Inherits BarCodeGeneratorBase : End Class
    Public Class UPCE0Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class UPCE1Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class UPCSupplemental2Generator : Inherits BarCodeGeneratorBase : End Class
    Public Class UPCSupplemental5Generator : Inherits BarCodeGeneratorBase : End Class

End Namespace
