' Derives three strings from one CRecord: a key, a GetKeyJa key and help text.
Imports teltarix.table.UTable

Public Interface IHelpProvider
    Function GetKey(record As CRecord) As String
    Function GetKeyJa(record As CRecord) As String
    Function GetHelp(record As CRecord) As String
End Interface
