Namespace HtmlFormattedLabelXamForms
''' <summary>
''' Adds no members of its own; on Android its renderer shows the Text as HTML.
''' </summary>
Public Class clsHtmlFormattedLabel
  Inherits Xamarin.Forms.Label


End Class
End Namespace
