' Stand-in for the FireForm form library (print options), written from the callers in src; not the real library.
' The enum members are the names the print classes use; several files name the same choice differently.

Imports System.Drawing

Namespace FireFormPDF

    Public Class PrintParameters

        Public Enum PrintTypeEnum
            Data
            DataDrivenImagedCopy
            DataDrivenLaserCopy
            Free
            Generated
            Laser
            LaserGenerated
            LaserGeneratedForm
            LaserPrint
            Normal
            PlainOutputBox
            PlainPaper
            Pre
            Pre_Printed
            Preprinted
            PreprintedForm
            PrintLaser
            PrintPreprinted
            QAPrint
            Raster
            ReportImaging
            Vector
        End Enum

        Public Enum FormKindEnum
            Corrected
            CorrectedPDF
            Fire
            Form
            Form5186
            IRS
            IrsCopy
            LaserTaxForm_TY2022
            Original
            Standard
            StandardPDF
            Tax
            W2Forms
            W2G
        End Enum

        Public Property PrintType As PrintTypeEnum
        Public Property FormKind As FormKindEnum
        ' Shift of the printed fields on a pre-printed sheet, and the change of the field boxes' size.
        Public Property PrePrintedOffset As Point
        Public Property PrePrintedSizeOffset As Point
        ' Fields filled on every form, such as the calendar year.
        Public ReadOnly Property DefaultData As New List(Of FieldDataInt)

    End Class

    Public Class FieldDataInt
        Public Property Name As String
        Public Property Value As String
    End Class

End Namespace
