''' <summary>
''' Lists three edit outcomes, numbered 0 to 2: save new, change existing, cancel.
''' </summary>
Public Enum enCalEditResult
    save_new = 0
    changed_existing = 1
    cancel = 2
End Enum
