' Describes a list control that stores no items: each method only raises an event for a listener
' to act on. AddItem passes one item at a time through the public fields, then raises
' AddItemEvent. The Process methods turn outside click and check notices into ItemClick and
' ItemCheck for subscribers.
Imports Xamarin.Forms

Namespace ListViewEx
Public Class ListViewControl
  Inherits View

#Region "Construction"
  Public Sub New()
  End Sub
#End Region

#Region "Public Events"
  Public Event AddItemEvent As EventHandler
  Public Event ClearItemEvent As EventHandler
  Public Event GetItemCountEvent As EventHandler

  Public Event ItemClick(ByVal TagValue As Object)
  Public Event ItemCheck(ByVal Checked As Boolean, ByVal TagValue As Object)
#End Region

#Region "Public Property"
  Public Property ItemCount() As Integer
    Get
      Return miItemCount
    End Get
    Set(ByVal Value As Integer)
      miItemCount = Value
    End Set
  End Property
  Private miItemCount As Integer
#End Region

#Region "Public Methods"
  Public Sub ClearItems()
    RaiseEvent ClearItemEvent(Me, EventArgs.Empty)
  End Sub

  ''' <summary>
  ''' The fields are set before the event is raised, so the listener reads this item's values; the
  ''' next AddItem overwrites them.
  ''' </summary>
  Public Sub AddItem(ByVal sValue As String, ByVal sTag As String, ByVal bFontBold As Boolean)
    Me.Value = sValue
    Me.ItemTag = sTag
    Me.FontBold = bFontBold
    RaiseEvent AddItemEvent(Me, EventArgs.Empty)
  End Sub

  Public Sub ProcessItemClick(ByVal TagValue As Object)
    RaiseEvent ItemClick(TagValue)
  End Sub

  Public Sub ProcessItemCheck(ByVal Checked As Boolean, ByVal TagValue As Object)
    RaiseEvent ItemCheck(Checked, TagValue)
  End Sub

  ''' <summary>
  ''' Only raises the event; ItemCount changes only if a listener sets it.
  ''' </summary>
  Public Sub GetItemCount()
    RaiseEvent GetItemCountEvent(Me, EventArgs.Empty)
  End Sub
#End Region

#Region "Public Variables"
  Public CheckBoxVisible As Boolean
  Public FontBold As Boolean
  Public Value As String
  Public ItemTag As String
  Public ForeColor As String
  Public FontSize As Integer
#End Region
End Class
End Namespace
