''' <summary>
''' Groups barcode-reading settings as public fields with initial values and no behavior of its own,
''' so any code holding an instance can change them directly. The format flags from _Barcode128
''' through _PatchCodes all start False, while multiple reads and extended Code 39 start enabled.
''' </summary>
Public Class ThBarcodeReaderConfig
    Public _DatabarOptions As Integer = 255
    Public _MultipleRead As Boolean = True
    Public _NoiseReduction As Integer = 0
    Public _QuietZoneSize As Integer = 0
    Public _LineJump As Integer = 1
    Public _ScanDirection As Integer = 15
    Public _SkewTolerance As Integer = 0
    Public _ColorProcessingLevel As Integer = 2
    ''' <summary>
    ''' _MinLength and _MaxLength start at 1 and 999, and the class never checks that the minimum
    ''' stays at or below the maximum.
    ''' </summary>
    Public _MinLength As Integer = 1
    Public _MaxLength As Integer = 999
    Public _ExtendedCode39 As Boolean = True
    Public _MinSpaceBarWidth As Integer = 2
    Public _MedianFilter As Boolean = False
    Public _Barcode128 As Boolean = False
    Public _Barcode25 As Boolean = False
    Public _Barcode39 As Boolean = False
    Public _BarcodeCodabar As Boolean = False
    Public _BarcodeDatabar As Boolean = False
    Public _BarcodeDataMatrix As Boolean = False
    Public _BarcodeEAN13 As Boolean = False
    Public _BarcodeEAN8 As Boolean = False
    Public _BarcodeMicroPDF417 As Boolean = False
    Public _BarcodePDF417e As Boolean = False
    Public _BarcodeUPCA As Boolean = False
    Public _BarcodeUPCE As Boolean = False
    Public _BarcodeQR As Boolean = False
    Public _BarcodePDF417a As Boolean = False
    Public _BarcodeUnread As Boolean = False
    Public _PatchCodes As Boolean = False
    ''' <summary>
    ''' Typed Object, so it starts as a boxed Boolean False and can later hold a value of any type.
    ''' </summary>
    Public bBarcodeNeeded As Object = False
End Class
