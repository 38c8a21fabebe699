''' <summary>
''' Declares a change handled as Commit and Revert pairs at three levels (the Controller, a
''' UComponentTree and a UPropertyTable), with after-hooks on the Controller and a Hashtable
''' description from ToDesc.
''' </summary>
Public Interface IModify

	Sub Commit(ByVal controller As rapidreport.designer.Controller)
	Sub Revert(ByVal controller As rapidreport.designer.Controller)

	Sub CommitComponent(ByVal tree As UComponentTree)
	Sub RevertComponent(ByVal tree As UComponentTree)

	Sub CommitProperty(ByVal table As UPropertyTable)
	Sub RevertProperty(ByVal table As UPropertyTable)

	Sub AfterCommit(ByVal controller As rapidreport.designer.Controller)
	Sub AfterRevert(ByVal controller As rapidreport.designer.Controller)

	Function ToDesc() As Hashtable

End Interface
