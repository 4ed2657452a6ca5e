Namespace Global.PNML

      Public Class PNMLNode
            Public Id, Name As String
      End Class

      Public Class PNMLPlace
            Inherits PNMLNode
            Public InitialMarking As Integer
      End Class

      Public Class PNMLTransition
            Inherits PNMLNode
            Public Delay As Double
            Public Role As String
            Public Inputs As New List(Of PNMLPlace), Outputs As New List(Of PNMLPlace)
      End Class

      ''' <summary>
      ''' A task in progress: the case it works for (0 while an emitter's case is not yet made) and
      ''' when it finishes.
      ''' </summary>
      Public Class PNMLTask
            Public Transition As PNMLTransition
            Public CaseNr As Integer
            Public Finish As Double
      End Class

      ''' <summary>
      ''' The place marking holds the case numbers of the tokens in each place.
      ''' </summary>
      Public Class PNMLGameState
            Public PlaceMarking As New Dictionary(Of PNMLPlace, List(Of Integer))
            Public TransitionMarking As New List(Of PNMLTask)
      End Class

      Public Class PNMLDocument
            Public Places As New List(Of PNMLPlace)
            Public Transitions As New List(Of PNMLTransition)
            Public GameState As New PNMLGameState
      End Class

End Namespace
