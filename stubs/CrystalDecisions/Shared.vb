' Stand-in for the report engine's shared types (CrystalDecisions.Shared), which can't be had here:
' the enums and export options that the viewer page uses, with the members that it calls.
Namespace CrystalDecisions.Shared

    ''' <summary>
    ''' Numbered as System.Drawing.Printing.PaperKind.
    ''' </summary>
    Public Enum PaperSize
        Custom = 0
        Letter = 1
        LetterSmall = 2
        Tabloid = 3
        Ledger = 4
        Legal = 5
        Statement = 6
        Executive = 7
        A3 = 8
        A4 = 9
        A4Small = 10
        A5 = 11
        B4 = 12
        B5 = 13
        Folio = 14
        USStandardFanfold = 39
        GermanStandardFanfold = 40
        GermanLegalFanfold = 41
    End Enum

    ''' <summary>
    ''' Portrait is 0 and Landscape 1 here, unlike the engine's PaperOrientation, which numbers
    ''' DefaultPaperOrientation 0, Portrait 1 and Landscape 2, so the orientation numbers the page
    ''' posts and shows follow this stub.
    ''' </summary>
    Public Enum PaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ExportFormatType
        RichText = 2
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        HTML32 = 6
        HTML40 = 7
        ExcelRecord = 8
    End Enum

    Public Enum ExportDestinationType
        DiskFile
    End Enum

    ''' <summary>
    ''' The page range that every export format takes.
    ''' </summary>
    Public Class FormatOptions
        Public Property FirstPageNumber As Integer
        Public Property LastPageNumber As Integer
        Public Property UsePageRange As Boolean
    End Class

    Public Class ExcelFormatOptions
        Inherits FormatOptions
        Public Property ExcelTabHasColumnHeadings As Boolean
        Public Property ExcelUseConstantColumnWidth As Boolean
        Public Property ExcelConstantColumnWidth As Double
    End Class

    Public Class HTMLFormatOptions
        Inherits FormatOptions
        Public Property HTMLFileName As String
        Public Property HTMLBaseFolderName As String
        Public Property HTMLEnableSeparatedPages As Boolean
        Public Property HTMLHasPageNavigator As Boolean
    End Class

    Public Class PdfRtfWordFormatOptions
        Inherits FormatOptions
    End Class

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class ExportOptions
        Public Property ExportFormatType As ExportFormatType
        Public Property ExportFormatOptions As FormatOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportDestinationOptions As DiskFileDestinationOptions

        Public Shared Function CreateExcelFormatOptions() As ExcelFormatOptions
            Return New ExcelFormatOptions()
        End Function

        Public Shared Function CreateHTMLFormatOptions() As HTMLFormatOptions
            Return New HTMLFormatOptions()
        End Function

        Public Shared Function CreatePdfRtfWordFormatOptions() As PdfRtfWordFormatOptions
            Return New PdfRtfWordFormatOptions()
        End Function

        Public Shared Function CreateDiskFileDestinationOptions() As DiskFileDestinationOptions
            Return New DiskFileDestinationOptions()
        End Function
    End Class

End Namespace
