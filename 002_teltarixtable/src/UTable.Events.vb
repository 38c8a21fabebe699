Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class UTable
    Inherits Control

#Region "Events"
#End Region

End Class
