Namespace Global.PNMLUtilities

      Public Class Installation
            ''' <summary>
            ''' Assembly version as text, read once when the type is first used.
            ''' </summary>
            Public Shared ReadOnly Version As String = GetType(Installation).Assembly.GetName().Version.ToString()
      End Class

End Namespace
