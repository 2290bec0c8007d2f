Imports System.ComponentModel

Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' Keeps alternative captions for menu items, such as "Collapse" and "Expand" for an item
    ''' whose text follows the state of what it acts on.
    ''' </summary>
    Public Class MenuExtension
        Inherits Component

        Private m_captions As New Dictionary(Of MenuItem, String())
        Private m_font As Font

        Public Sub New(ByVal container As IContainer)
            MyBase.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>
        ''' The font of the menu items.
        ''' </summary>
        Public Property Font() As Font
            Get
                Return m_font
            End Get
            Set(ByVal value As Font)
                m_font = value
            End Set
        End Property

        Public Sub SetCaptions(ByVal item As MenuItem, ByVal captions() As String)
            m_captions(item) = If(captions, New String(-1) {})
        End Sub

        ''' <summary>
        ''' The captions of the item; an empty array when it has none.
        ''' </summary>
        Public Function GetCaptions(ByVal item As MenuItem) As String()
            Dim captions() As String = Nothing
            If m_captions.TryGetValue(item, captions) Then Return captions
            Return New String(-1) {}
        End Function

    End Class

End Namespace
