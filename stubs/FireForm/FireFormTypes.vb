' Stand-in for the FireForm form library (interfaces side), written from the callers in src; not the real library.
' GetNewFromInterfaceName makes the data object of a form interface for a tax year, and the enums carry the
' check-box choices the print code names.

Namespace FireFormInterfaces

    Public Class FireFormTypes

        ''' <summary>
        ''' Returns a new data object for the interface name, e.g. "I_1099_NEC" gives a new
        ''' FireFormData.Forms2026._1099_NEC for 2026 and "IW_2" a FireFormData.Forms2026.W_2.
        ''' </summary>
        Public Shared Function GetNewFromInterfaceName(taxYear As Short, interfaceName As String) As Object
            If String.IsNullOrEmpty(interfaceName) OrElse Not interfaceName.StartsWith("I", StringComparison.Ordinal) Then
                Throw New ArgumentException("Not a form interface name: " & interfaceName, NameOf(interfaceName))
            End If
            Dim typeName As String = "FireFormData.Forms" & taxYear.ToString() & "." & interfaceName.Substring(1)
            Dim formType As Type = GetType(FireFormTypes).Assembly.GetType(typeName, False, True)
            If formType Is Nothing Then
                Throw New ArgumentException("No form for " & interfaceName & " in tax year " & taxYear.ToString(), NameOf(interfaceName))
            End If
            Return Activator.CreateInstance(formType)
        End Function

    End Class

End Namespace

Namespace FireFormInterfaces.Forms2022

    Public Enum e_1099_LTCType_Payments_
        Per_diem
        Reimbursed
    End Enum

    Public Enum e_1099_QDistribution_from_
        Coverdell_ESA
        [Private]
        State
    End Enum

    Public Enum e_1099_SAType_of_account_
        ar1
        ar2
        ar3
    End Enum

    Public Enum e_5498_SAType_of_account_
        HSA
        MSA
        Ma_MSA
    End Enum

End Namespace
