' Base view model for IRS form screens. It holds one recipient view model and, when constructed,
' copies the names, tax IDs, phone and addresses of that recipient and its parent filer into plain
' string properties. Each of those properties falls back to String.Empty when any link in the
' chain is Nothing. Three shared DataTables are held once for all instances. A CommandAction
' event, with CommandEventArgs carrying a CommandTypeEnum value, lets a form signal a delete, save
' or undelete, while the Can flags hold which of those are currently allowed.
Imports LanraNix.TaxSoftware.Model

Public Class _BaseIrsFormVM
    Inherits _BaseVM

    ''' <summary>
    ''' These are Shared, so every instance and every derived form view model sees the same three
    ''' tables, created once when the class is first used.
    ''' </summary>
    Public Shared DtFiler As New Data.DataTable
    Public Shared DtRecip As New Data.DataTable
    Public Shared DtTax As New Data.DataTable

    Public Event CommandAction(ByVal sender As Object, ByVal args As CommandEventArgs)

    Public Property CanDelete As Boolean
    Public Property CanCreateNew As Boolean
    Public Property CanSave As Boolean

    Public Property CurrRecipientVm As RecipientVM

    ''' <summary>
    ''' Starts at -1 and keeps that value until something assigns it.
    ''' </summary>
    Public Property Id As Integer = -1
    Public Property IsFiled As Boolean
    Public Property IsFilled As Boolean
    Public Property IsVoided As Boolean

    ''' <summary>
    ''' Property initializers run before the constructor body, when CurrRecipientVm is still
    ''' Nothing. Each of these therefore starts as String.Empty, and the constructor then sets it
    ''' again from the recipient it is given.
    ''' </summary>
    Public Property FilerAddressLine1 As String = If(CurrRecipientVm?.ParentFilerVm?.EntityAddress?.AddressLine1, String.Empty)
    Public Property FilerAddressLine2 As String = If(CurrRecipientVm?.ParentFilerVm?.EntityAddress?.AddressLine2, String.Empty)
    Public Property FilerAddressCityStatePostalCode As String = If(CurrRecipientVm?.ParentFilerVm?.EntityAddress?.CityStateZip, String.Empty)
    Public Property FilerEntityName1 As String = If(CurrRecipientVm?.ParentFilerVm?.EntityName1, String.Empty)
    Public Property FilerEntityName2 As String = If(CurrRecipientVm?.ParentFilerVm?.EntityName2, String.Empty)
    Public Property FilerPhone As String = If(CurrRecipientVm?.ParentFilerVm?.Phone.Number, String.Empty)
    Public Property FilerFederalTaxId As String = If(CurrRecipientVm?.ParentFilerVm?.TaxId, String.Empty)
    Public Property RecipientTaxId As String = If(CurrRecipientVm?.TaxId, String.Empty)
    Public Property RecipientEntityName1 As String = If(CurrRecipientVm?.EntityName1, String.Empty)
    Public Property RecipientEntityName2 As String = If(CurrRecipientVm?.EntityName2, String.Empty)
    Public Property RecipientNameFirst As String = If(CurrRecipientVm?.PersonNameFirst, String.Empty)
    Public Property RecipientNameLast As String = If(CurrRecipientVm?.PersonNameLast, String.Empty)
    Public Property RecipientNameMiddleInitial As String = If(CurrRecipientVm?.PersonNameMiddle, String.Empty)
    Public Property RecipientNameSuffix As String = If(CurrRecipientVm?.PersonNameSuffix, String.Empty)
    Public Property RecipientAddressCityStateCountryPostalCode As String = If(CurrRecipientVm?.EntityAddress?.CityStateZip, String.Empty)
    Public Property RecipientAddressLines1And2 As String = If(CurrRecipientVm?.EntityAddress.AddressLines1and2, String.Empty)
    Public Property StrFolder As String = "Instructions"
    ''' <summary>
    ''' Several entries name the same file: F1099AInstruction and F1099CInstruction share one PDF,
    ''' and so do F1099IntInstruction and F1099OidInstruction.
    ''' </summary>
    Public Property F1095CInstuction As String = "i109495c.pdf"
    Public Property F1096Instruction As String = "f1096.pdf"
    Public Property F1098Instruction As String = "i1098.pdf"
    Public Property F1099AInstruction As String = "i1099a and 1099c.pdf"
    Public Property F1099CAPInstruction As String = "i1099CAP.pdf"
    Public Property F5498ESAInstruction As String = "i5498ESA.pdf"
    Public Property F1098TInstruction As String = "i1098e and 1098t.pdf"
    Public Property F1099BInstruction As String = "i1099b.pdf"
    Public Property F1095BInstruction As String = "i109495b.pdf"
    Public Property F1099CInstruction As String = "i1099a and 1099c.pdf"
    Public Property F1099DivInstruction As String = "i1099div.pdf"
    Public Property F1099IntInstruction As String = "i1099int.pdf"
    Public Property F1099SaInstruction As String = "i1099sa and 5498sa.pdf"
    Public Property F1099OidInstruction As String = "i1099int.pdf"
    Public Property F1099PATRInstruction As String = "i1099patr.pdf"
    Public Property F1099QInstruction As String = "i1099Q.pdf"
    Public Property F1099LtcInstruction As String = "i1099ltc.pdf"
    Public Property F1099MiscInstruction As String = "i1099msc.pdf"
    Public Property F1099RInstruction As String = "i1099r and 5498.pdf"
    Public Property F1099SInstruction As String = "i1099s.pdf"
    Public Property F1099GInstruction As String = "i1099g.pdf"
    Public Property Fw2Instruction As String = "iw2-w3-w2c-w3c.pdf"
    Public Property F9854EsaInstruction As String = "i5498esa.pdf"
    Public Property FW2GInstruction As String = "iw2g.pdf"
    Public Property F3921Instruction As String = "i3921.pdf"
    ''' <summary>
    ''' Holds message text only, and nothing in this class reads it.
    ''' </summary>
    Public Property SecondSateInfoMessage As String = "It looks like you are about to enter tax data for a second state.  If you decide to e-file this form, only the first line of state tax data will be transmitted to the IRS (for states participating in the IRS CFSFP).  You will need to file the second state separately by paper."

    ''' <summary>
    ''' CommandEventArgs carries these values in the CommandAction event. Because the numbers are
    ''' set explicitly, Delete, Save and Undelete cast to 0, 1 and 2.
    ''' </summary>
    Public Enum CommandTypeEnum
        Delete = 0
        Save = 1
        Undelete = 2
    End Enum

    ''' <summary>
    ''' Stores the recipient in the auto-property's backing field, then reads each value once. Later
    ''' changes on the recipient do not show here unless these properties are set again. A Nothing
    ''' recipient gives all empty strings. A recipient whose ParentFilerVm is Nothing keeps its own
    ''' names and address, while every Filer property becomes String.Empty.
    ''' </summary>
    Public Sub New(ByVal currentRecipientVm As RecipientVM)
        _CurrRecipientVm = currentRecipientVm
        FilerAddressLine1 = If(CurrRecipientVm?.ParentFilerVm?.EntityAddress?.AddressLine1, String.Empty)
        FilerAddressLine2 = If(CurrRecipientVm?.ParentFilerVm?.EntityAddress?.AddressLine2, String.Empty)
        FilerAddressCityStatePostalCode = If(CurrRecipientVm?.ParentFilerVm?.EntityAddress?.CityStateZip, String.Empty)
        FilerEntityName1 = If(CurrRecipientVm?.ParentFilerVm?.EntityName1, String.Empty)
        FilerEntityName2 = If(CurrRecipientVm?.ParentFilerVm?.EntityName2, String.Empty)
        ' Phone is also null-checked here, so a filer whose Phone is Nothing gives String.Empty
        ' rather than an exception.
        FilerPhone = If(CurrRecipientVm?.ParentFilerVm?.Phone?.Number, String.Empty)
        FilerFederalTaxId = If(CurrRecipientVm?.ParentFilerVm?.TaxId, String.Empty)
        RecipientTaxId = If(CurrRecipientVm?.TaxId, String.Empty)
        RecipientEntityName1 = If(CurrRecipientVm?.EntityName1, String.Empty)
        RecipientEntityName2 = If(CurrRecipientVm?.EntityName2, String.Empty)
        RecipientNameFirst = If(CurrRecipientVm?.PersonNameFirst, String.Empty)
        RecipientNameLast = If(CurrRecipientVm?.PersonNameLast, String.Empty)
        RecipientNameMiddleInitial = If(CurrRecipientVm?.PersonNameMiddle, String.Empty)
        RecipientNameSuffix = If(CurrRecipientVm?.PersonNameSuffix, String.Empty)
        RecipientAddressCityStateCountryPostalCode = If(CurrRecipientVm?.EntityAddress?.CityStateZip, String.Empty)
        ' If EntityAddress is Nothing, both recipient address properties end up as String.Empty.
        RecipientAddressLines1And2 = If(CurrRecipientVm?.EntityAddress?.AddressLines1and2, String.Empty)
    End Sub

    ''' <summary>
    ''' Event data for CommandAction, in which CommandType tells a handler which command was
    ''' requested.
    ''' </summary>
    Public Class CommandEventArgs
        Inherits EventArgs
        Public Property CommandType As CommandTypeEnum
    End Class
End Class
