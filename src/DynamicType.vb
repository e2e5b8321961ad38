''' <summary>The kind of an element of a DynamicData message.</summary>
Public Enum DynamicType
    None = 0
    OptionField
End Enum
