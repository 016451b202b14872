' Stand-in for the List & Label 16 reporting engine, which can't be had here: only the
' enumerations that AnalysePP uses.

Public Enum LlAutoMasterMode
    AsFields
End Enum

Public Enum LlProject
    List
End Enum

Public Enum LlPrintMode
    Normal
    Preview
    MultipleJobs
    Export
End Enum

Public Enum LlBoxType
    NormalMeter
End Enum
