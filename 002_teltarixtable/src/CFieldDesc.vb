' Describes how one field of a record is laid out and behaves: its grid region, the provider that
' creates its editors, whether it can be sorted or vertically merged, and an optional comparer of
' its own. Setting and Setting2 are created lazily. HasSetting and HasSetting2 report whether a
' value exists without creating one.
Partial Public Class UTable
    Public Class CFieldDesc

        Public CreateCaption As Boolean = True
        Public UserSortable As EAllow = EAllow.DEFAULT
        Public MergeCaption As Object = Nothing
        ''' <summary>
        ''' When set, Content.Sort uses this comparer for this key instead of the table-wide
        ''' comparer.
        ''' </summary>
        Public Comparer As CComparer = Nothing
        Public Layout As CGrid.CRegion
        Public Provider As IFieldProvider
        Public VerticalMerge As Boolean = False

        Public Sub New()

        End Sub

        Public Sub New(ByVal provider As IFieldProvider, ByVal layout As CGrid.CRegion)
            Me.Initialize(provider, layout)
        End Sub

        Public Sub Initialize(ByVal provider As IFieldProvider, ByVal layout As CGrid.CRegion)
            Me.Provider = provider
            Me.Layout = layout
            ' Takes the provider's setting object as its own.
            Me.Setting = provider.Setting
        End Sub

#Region "#Setting@CFieldDesc"

        Private _Setting As CSetting

        Public Function HasSetting() As Boolean
            Return _Setting IsNot Nothing
        End Function

        Public Sub ClearSetting()
            ' After clearing, the next read of Setting creates a fresh empty CSetting, so clearing
            ' resets the value rather than leaving Nothing.
            Me.Setting = Nothing
        End Sub

        Public Property Setting() As CSetting
            Get
                If Me._Setting Is Nothing Then
                    Me._Setting = New CSetting()
                End If
                Return Me._Setting
            End Get
            Set(ByVal value As CSetting)
                Me._Setting = value
            End Set
        End Property
#End Region

#Region "#Setting2@CFieldDesc"

        Private _Setting2 As CSetting

        Public Function HasSetting2() As Boolean
            Return _Setting2 IsNot Nothing
        End Function

        Public Sub ClearSetting2()
            Me.Setting2 = Nothing
        End Sub

        Public Property Setting2() As CSetting
            Get
                If Me._Setting2 Is Nothing Then
                    Me._Setting2 = New CSetting()
                End If
                Return Me._Setting2
            End Get
            Set(ByVal value As CSetting)
                Me._Setting2 = value
            End Set
        End Property
#End Region

    End Class


End Class
