' Stand-in for the FireForm form library (data objects), written from the callers in src; not the real library.
' Tax year 2022 forms that are printed: each class carries exactly the properties the code sets.

Namespace FireFormData.Forms2022

    ' Form 1099-CAP: one object per form, printed (PrintTax*.vb); the properties are the boxes the callers fill.
    Public Class _1099_CAP
        Public Property CORPORATIONS_TIN_ As String
        Public Property CORPORATIONS_Name1_ As String
        Public Property CORPORATIONS_address1_ As String
        Public Property CORPORATIONS_address2_ As String
        Public Property CORPORATIONS_city_ As String
        Public Property CORPORATIONS_state_ As String
        Public Property CORPORATIONS_country_code_ As String
        Public Property CORPORATIONS_ZIP_code_ As String
        Public Property CREDITORS_telephone_number_ As String
        Public Property SHAREHOLDERS_TIN_ As String
        Public Property SHAREHOLDERS_Name1_ As String
        Public Property SHAREHOLDERS_Name2_ As String
        Public Property SHAREHOLDERS_address1_ As String
        Public Property SHAREHOLDERS_address2_ As String
        Public Property SHAREHOLDERS_city_ As String
        Public Property SHAREHOLDERS_state_ As String
        Public Property SHAREHOLDERS_country_ As String
        Public Property SHAREHOLDERS_ZIP_ As String
        Public Property For_calendar_year_ As String
        Public Property VOID_ As Boolean
        Public Property CORRECTED_ As Boolean
        Public Property Account_number_ As String
        Public Property Date_sale_exchange_ As Date
        Public Property Aggregate_amount_ As Decimal
        Public Property No_shares_exchange_ As Integer
        Public Property Box5_ As String
        Public Property Classes_stock_exchange_ As String
    End Class

    ' Form 1099-LTC: one object per form, printed (PrintTax*.vb); the properties are the boxes the callers fill.
    Public Class _1099_LTC
        Public Property PAYERS_TIN_ As String
        Public Property PAYERS_Name1_ As String
        Public Property PAYERS_address1_ As String
        Public Property PAYERS_address2_ As String
        Public Property PAYERS_city_ As String
        Public Property PAYERS_state_ As String
        Public Property PAYERS_country_code_ As String
        Public Property PAYERS_postal_code_ As String
        Public Property PAYERS_telephone_no_ As String
        Public Property POLICYHOLDERS_TIN_ As String
        Public Property POLICYHOLDERS_name1_ As String
        Public Property POLICYHOLDERS_name2_ As String
        Public Property POLICYHOLDERS_address1_ As String
        Public Property POLICYHOLDERS_address2_ As String
        Public Property POLICYHOLDERS_city_ As String
        Public Property POLICYHOLDERS_state_ As String
        Public Property POLICYHOLDERS_country_ As String
        Public Property POLICYHOLDERS_postal_code_ As String
        Public Property calendar_year_ As String
        Public Property VOID_ As Boolean
        Public Property CORRECTED_ As Boolean
        Public Property Qualified_contract_ As Boolean
        Public Property Chronically_ill_ As Boolean
        Public Property Terminally_ill_ As Boolean
        Public Property Type_Payments_ As FireFormInterfaces.Forms2022.e_1099_LTCType_Payments_
        Public Property Account_number_ As String
        Public Property Longterm_care_benefits_ As Decimal
        Public Property Accelerated_death_benefits_ As Decimal
        Public Property INSUREDS_TIN_ As String
        Public Property INSUREDS_name_ As String
        Public Property INSUREDS_Street_address_ As String
        Public Property INSUREDS_city_ As String
        Public Property INSUREDS_state_ As String
        Public Property INSUREDS_postal_code_ As String
        Public Property INSUREDS_country_ As String
        Public Property Date_certified_ As Date
    End Class

    ' Form 1099-Q: one object per form, printed (PrintTax*.vb); the properties are the boxes the callers fill.
    Public Class _1099_Q
        Public Property PAYERS_TRUSTEES_TIN_ As String
        Public Property PAYERS_Name1_ As String
        Public Property PAYERS_address1_ As String
        Public Property PAYERS_address2_ As String
        Public Property PAYERS_city_ As String
        Public Property PAYERS_state_ As String
        Public Property PAYERS_country_code_ As String
        Public Property PAYERS_ZIP_code_ As String
        Public Property PAYERS_telephone_number_ As String
        Public Property RECIPIENTS_TIN_ As String
        Public Property RECIPIENTS_Name1_ As String
        Public Property RECIPIENTS_Name2_ As String
        Public Property RECIPIENTS_address1_ As String
        Public Property RECIPIENTS_address2_ As String
        Public Property RECIPIENTS_city_ As String
        Public Property RECIPIENTS_state_ As String
        Public Property RECIPIENTS_country_ As String
        Public Property RECIPIENTS_ZIP_ As String
        Public Property calendar_year_ As String
        Public Property VOID_ As Boolean
        Public Property CORRECTED_ As Boolean
        Public Property Trustee_trustee_ As Boolean
        Public Property Designated_beneficiary_ As Boolean
        Public Property Distribution_from_ As FireFormInterfaces.Forms2022.e_1099_QDistribution_from_
        Public Property Account_number_ As String
        Public Property Gross_distribution_ As Decimal
        Public Property Earnings_ As Decimal
        Public Property Basis_ As Decimal
        Public Property Distribution_code_ As String
        Public Property Fair_market_value_ As Decimal
    End Class

    ' Form 1099-SA: one object per form, printed (PrintTax*.vb); the properties are the boxes the callers fill.
    Public Class _1099_SA
        Public Property TRUSTEES_TIN_ As String
        Public Property TRUSTEES_Name1_ As String
        Public Property TRUSTEES_address_1_ As String
        Public Property TRUSTEES_address_2_ As String
        Public Property TRUSTEES_city_ As String
        Public Property TRUSTEES_state_ As String
        Public Property TRUSTEES_country_code_ As String
        Public Property TRUSTEES_ZIP_code_ As String
        Public Property TRUSTEES_telephone_number_ As String
        Public Property RECIPIENTS_TIN_ As String
        Public Property RECIPIENTS_Name1_ As String
        Public Property RECIPIENTS_Name2_ As String
        Public Property RECIPIENTS_address_ As String
        Public Property RECIPIENTS_city_ As String
        Public Property RECIPIENTS_state_ As String
        Public Property RECIPIENTS_country_ As String
        Public Property RECIPIENTS_ZIP_ As String
        Public Property calendar_year_ As String
        Public Property VOID_ As Boolean
        Public Property CORRECTED_ As Boolean
        Public Property Account_number_ As String
        Public Property Distribution_code_ As String
        Public Property Gross_distribution_ As Decimal
        Public Property Earnings_on_excess_cont_ As Decimal
        Public Property FMV_date_of_death_ As Decimal
        Public Property Type_of_account_ As FireFormInterfaces.Forms2022.e_1099_SAType_of_account_
    End Class

    ' Form 5498-ESA: one object per form, printed (PrintTax*.vb); the properties are the boxes the callers fill.
    Public Class _5498_ESA
        Public Property TRUSTEES_TIN_ As String
        Public Property TRUSTEES_name1_ As String
        Public Property TRUSTEES_address1_ As String
        Public Property TRUSTEES_address2_ As String
        Public Property TRUSTEES_city_ As String
        Public Property TRUSTEES_state_ As String
        Public Property TRUSTEES_country_code_ As String
        Public Property TRUSTEES_ZIP_code_ As String
        Public Property BENEFICIARYS_TIN_ As String
        Public Property BENEFICIARYS_Name1_ As String
        Public Property BENEFICIARYS_Name2_ As String
        Public Property BENEFICIARYS_address_ As String
        Public Property BENEFICIARYS_city_ As String
        Public Property BENEFICIARYS_state_ As String
        Public Property BENEFICIARYS_country_ As String
        Public Property BENEFICIARYS_ZIP_ As String
        Public Property VOID_ As Boolean
        Public Property CORRECTED_ As Boolean
        Public Property Account_number_ As String
        Public Property Coverdell_ESA_contributions_ As Decimal
        Public Property Rollover_contributions_ As Decimal
    End Class

    ' Form 5498-SA: one object per form, printed (PrintTax*.vb); the properties are the boxes the callers fill.
    Public Class _5498_SA
        Public Property TRUSTEES_TIN_ As String
        Public Property TRUSTEES_Name1_ As String
        Public Property TRUSTEES_address_1_ As String
        Public Property TRUSTEES_address_2_ As String
        Public Property TRUSTEES_city_ As String
        Public Property TRUSTEES_state_ As String
        Public Property TRUSTEES_country_code_ As String
        Public Property TRUSTEES_ZIP_code_ As String
        Public Property TRUSTEES_telephone_number_ As String
        Public Property PARTICIPANTS_TIN_ As String
        Public Property PARTICIPANTS_Name1_ As String
        Public Property PARTICIPANTS_Name2_ As String
        Public Property PARTICIPANTS_address_1_ As String
        Public Property PARTICIPANTS_city_ As String
        Public Property PARTICIPANTS_state_ As String
        Public Property PARTICIPANTS_country_ As String
        Public Property PARTICIPANTS_ZIP_ As String
        Public Property VOID_ As Boolean
        Public Property CORRECTED_ As Boolean
        Public Property Account_number_ As String
        Public Property Archer_MSA_made_2018_ As Decimal
        Public Property Total_contributions_made_2018_ As Decimal
        Public Property Total_contrib_2019_ As Decimal
        Public Property Rollover_contributions_ As Decimal
        Public Property FMV_ As Decimal
        Public Property Type_of_account_ As FireFormInterfaces.Forms2022.e_5498_SAType_of_account_
    End Class

End Namespace
