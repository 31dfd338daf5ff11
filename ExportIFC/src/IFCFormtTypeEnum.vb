''' <summary>
''' Selects the IFC 4 or IFC 2X3 output format, each labeled by a Description attribute.
''' </summary>
Public Enum IFCFormtTypeEnum

    <ComponentModel.Description("IFC 4")> ifc4

    <ComponentModel.Description("IFC 2X3")> ifc2x3

End Enum
