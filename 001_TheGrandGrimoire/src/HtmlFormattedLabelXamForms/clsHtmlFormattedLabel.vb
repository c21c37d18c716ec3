Namespace HtmlFormattedLabelXamForms
''' <summary>
''' Adds no members of its own, so it behaves as a plain Label.
''' </summary>
Public Class clsHtmlFormattedLabel
  Inherits Xamarin.Forms.Label


End Class
End Namespace
