Namespace AutoprovConsts
    ''' <summary>
    ''' GetParams matches param_type against the member name text, e.g. "BrandParams".
    ''' </summary>
    Public Enum ParamsTypes
        BrandParams
    End Enum
End Namespace

Namespace AutoprovConsts.Enums
    Public Enum LicenseStatus
        ''' <summary>
        ''' Tests read LicenseStatus "1" for an active licence, so the numeric values matter.
        ''' </summary>
        Inactive
        Active
    End Enum
End Namespace
