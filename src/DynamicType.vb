' Kinds of element in a DynamicData page.
Public Enum DynamicType
    TextField
    PictureField
    OptionField
    PageBreak
End Enum
