''' <summary>
''' Declares a change that is committed or reverted against a ReportDesign using desc and baggage
''' hashtables, with matching operations on a UPropertyTable, AfterCommit and AfterRevert hooks
''' taking the Controller, and a Hashtable from ToDesc.
''' </summary>
Public Interface IInnerModify

	Sub Commit(ByVal reportDesign As jp.co.teltarix.report.ReportDesign, ByVal desc As Hashtable, ByVal baggage As Hashtable)
	Sub Revert(ByVal reportDesign As jp.co.teltarix.report.ReportDesign, ByVal desc As Hashtable, ByVal baggage As Hashtable)

	Sub CommitProperty(ByVal table As UPropertyTable, ByVal baggage As Hashtable)
	Sub RevertProperty(ByVal table As UPropertyTable, ByVal baggage As Hashtable)

	Sub AfterCommit(ByVal controller As Controller)
	Sub AfterRevert(ByVal controller As Controller)

	Function ToDesc() As Hashtable

End Interface
