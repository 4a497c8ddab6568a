' Stand-in for the FireForm form library (form outputs of tax year 2022), written from the callers in src; not the real library.
' Each class is one form copy; PdfFormOutput and PrintFormOutput (FormOutput.vb) do the work. Backers (instructions) only make PDFs.

Namespace FireFormPDF.Forms2022

    Public Class Print_5123_LSAA_1099SA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5124_LSAA_B_1099SA_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5124_LSAA_B_1099SA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5125_LSAC_1099SA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5126_L58ESAA_5498ESA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5127_L58ESAB_5498ESA_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5127_L58ESAB_5498ESA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5128_L58ESAC_5498ESA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5133_L58SAA_5498SA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5134_L58SAB_5498SA_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5134_L58SAB_5498SA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5135_L58SAC_5498SA_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5190_LLTCA_1099LTC_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5191_LLTCB_1099LTC_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5191_LLTCB_1099LTC_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5192_LLTCC_1099LTC_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5192_LLTCC_1099LTC_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5193_LLTCD_1099LTC_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5194_LQA_1099Q_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5195_LQB_1099Q_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5195_LQB_1099Q_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5196_LQC_1099Q_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5197_LCAPA_1099CAP_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5198_LCAPB_1099CAP_2022_Backer
        Inherits PdfFormOutput
    End Class

    Public Class Print_5198_LCAPB_1099CAP_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

    Public Class Print_5199_LCAPC_1099CAP_2022_OUTPUT
        Inherits PrintFormOutput
    End Class

End Namespace
