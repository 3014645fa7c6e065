// Stand-in for GdPicture14: the enumerations that the program names (status codes, formats, modes).
namespace GdPicture14
{
    public enum GdPictureStatus { OK = 0, GenericError = 1, InvalidBookmarkId = 2, PropertyNotFound = 3, TwainError = 4 }
    /// <summary>
    /// Barcode1DWriterType and the other empty enumerations below have no members here, unlike
    /// GdPicture14, which defines named values for each; only the type names can be used.
    /// </summary>
    public enum Barcode1DWriterType { }
    public enum BarcodeQREncodingMode { BarcodeQREncodingModeNumeric = 1, BarcodeQREncodingModeByte = 2 }
    public enum BarcodeQRErrorCorrectionLevel { BarcodeQRErrorCorrectionLevelH = 3 }
    public enum DespeckleType { DespeckleWhite = 1, RemoveRectangularSpecks = 2, TypeTextBlock = 3 }
    public enum DocumentFormat { DocumentFormatPDF = 1, DocumentFormatTIFF = 2, DocumentFormatDOCX = 3 }
    public enum ForegroundMixMode { ForegroundMixModeMASKPEN = 9, ForegroundMixModeMERGEPEN = 15, ForegroundMixModeNOTMASKPEN = 8, ForegroundMixModeXORPEN = 7 }
    public enum LineRemoveOrientation { Horizontal = 1, Both = 3, All = 3 }
    public enum OCRContext { OCRContextDocument = 0, DocumentStandard = 0 }
    public enum OCRLanguage { English = 0, OCRLanguageEnglish = 0, french, german, italian, spanish, portuguese, dutch }
    public enum OCRMode { OCRModeRecognizer = 0, OCRModeReadSingleWord = 1 }
    public enum PdfActionType { }
    public enum PdfAdvancedImageCompression { PdfAdvancedImageCompressionNone = 0, PdfAdvancedImageCompressionAuto = 1, OriginalJPEG = 2 }
    public enum PdfAnnotationBorderStyle { PdfAnnotationBorderStyleSolid = 0 }
    public enum PdfAnnotationLineEndingStyle { PdfAnnotationLineEndingStyleSquare = 1 }
    public enum PdfCompression { PdfCompressionFlate = 1, PdfCompressionJPEG = 2 }
    public enum PdfConformance { PDF = 0, PDF_A_1a = 1, PDF_A_3b = 2 }
    public enum PdfDestinationType { Unknown = 0, PdfDestinationTypeXYZ = 1, PdfDestinationXYZ = 1, PdfDestinationTypeFit = 2, DestinationTypeFit = 2, Specific = 3 }
    public enum PdfEncryption { PdfEncryptionNone = 0, PdfEncryption40BitRC4 = 1, PdfEncryption128BitRC4 = 2, PdfEncryption128BitAES = 3, PdfEncryption256BitAES = 4 }
    public enum PdfMeasurementUnit { PdfMeasurementUnitUndefined = 0, PdfMeasurementUnitPoint = 1, PdfMeasurementUnitInch = 2, PdfMeasurementUnitCentimeter = 3 }
    public enum PdfOrigin { PdfOriginTopLeft = 1 }
    public enum PdfRubberStampAnnotationIcon { DraftDark = 1 }
    public enum PdfStandardFont { PdfFontHelveticaBold = 1 }
    public enum TiffCompression { TiffCompressionAUTO = 0, TiffCompressionCCITT4 = 4, TiffCompressionJPEG = 7 }
    public enum TwainPixelType { TWPT_BW = 0, TWPT_GRAY = 1, TWPT_RGB = 2 }
    /// <summary>
    /// Only the error state has a name here, while GdPicture14 names each TWAIN state, so
    /// TwainGetState in this stub returns the bare numbers 3 to 6.
    /// </summary>
    public enum TwainStatus { TWAIN_ERROR = -1 }
    public enum ViewerMouseMode { MouseModeDefault = 0, ViewerMouseModeDefault = 0, MouseModeAreaSelection = 1, ViewerMouseModeAreaSelection = 1, MouseModePan = 2, ViewerMouseModePan = 2, MouseModeAreaZoom = 3, MouseModeMagnifier = 4, ViewerMouseModeMagnifier = 4 }
    public enum ViewerZoomMode { ZoomModeWidthViewer = 2 }
    public enum DisplayQuality { }
    public enum MouseButton { }
    public enum PageDisplayMode { }
    public enum PdfActionLaunchOperation { }
    public enum ViewerDocumentAlignment { }
    public enum ViewerDocumentPosition { }
    public enum ViewerMouseWheelMode { }
}
