' Stand-in for the FireForm form library (form outputs of tax year 2026), written from the callers in src; not the real library.
' Each class is one form copy; PdfFormOutput and PrintFormOutput (FormOutput.vb) do the work. Backers (instructions) only make PDFs.

Namespace FireFormPDF.Forms2026

    Public Class Print_1099_NEC_CopyB_Copy2_WthInstrctns_2026
        Inherits PrintFormOutput
    End Class

    Public Class Print_5110_1099NEC_2026_CopyA_Output
        Inherits PrintFormOutput
    End Class

    Public Class Print_5111_1099NEC_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5111_1099NEC_2026_CopyB_Output
        Inherits PrintFormOutput
    End Class

    Public Class Print_5112_1099NEC_2026_Copy2_Copy1_Output
        Inherits PrintFormOutput
    End Class

    Public Class Print_5120_1099INT_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5121_1099INT_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5121_1099INT_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5122_1099INT_2026_Copy2_1_Output
        Inherits PrintFormOutput
    End Class

    Public Class Print_5130_1099DIV_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5131_1099DIV_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5131_1099DIV_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5132_1099DIV_2026_Copy2_1_Output
        Inherits PrintFormOutput
    End Class

    Public Class Print_5137_1099C_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5138_1099C_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5138_1099C_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5146_1099A_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5147_1099A_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5147_1099A_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5153_1099B_2026_CopyA_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5154_1099B_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5154_1099B_2026_CopyB_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5155_1099B_2026_Copy2_1_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5156_1099G_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5157_1099G_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5157_1099G_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5158_1099G_2026_Copy2_1_Output
        Inherits PrintFormOutput
    End Class

    Public Class Print_5166_1099PATR_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5167_1099PATR_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5167_1099PATR_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5185_1098E_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5186_1098E_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5186_1098E_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5230_W2G_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5231_W2G_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5232_W2G_2026_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5232_W2G_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5233_W2G_2026_OUTPUT
        Inherits PrintFormOutput
    End Class

End Namespace
