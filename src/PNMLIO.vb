Imports PNML

Namespace Global.PNMLIO

      Public Class PNMLIO

            ''' <summary>
            ''' Reads the whole XML into a DOM and takes the first "net" element in any namespace.
            ''' It reads places, then transitions, then arcs, because find can only resolve arc ends
            ''' to nodes already read. With no net it returns Nothing and leaves into untouched.
            ''' Otherwise it appends to into, or to a new document, and returns it.
            ''' </summary>
            Public Shared Function Import(ByVal reader As XmlReader, ByVal into As PNMLDocument) As PNMLDocument
                  Dim xml As New XmlDocument()
                  xml.Load(reader)
                  Dim net As XmlElement = xml.GetElementsByTagName("net", "*")(0)
                  If net Is Nothing Then Return Nothing
                  If into Is Nothing Then into = New PNMLDocument()
                  ' Places and transitions share one id map, so a transition with a place's id
                  ' replaces that place for arc lookup.
                  Dim nodes As New Dictionary(Of String, PNMLNode)
                  For Each e As XmlElement In net.GetElementsByTagName("place", "*")
                        Dim place As PNMLPlace = named(New PNMLPlace(), e, nodes)
                        ' A place without initialMarking/text keeps the default of 0 tokens.
                        Dim marking As XmlElement = child(e, "initialMarking", "text")
                        If marking IsNot Nothing Then place.InitialMarking = Convert.ToInt32(marking.InnerText.Trim())
                        into.Places.Add(place)
                  Next
                  For Each e As XmlElement In net.GetElementsByTagName("transition", "*")
                        Dim transition As PNMLTransition = named(New PNMLTransition(), e, nodes)
                        Dim delay As XmlElement = child(e, "toolspecific", "delay"), role As XmlElement = child(e, "toolspecific", "role")
                        ' The invariant culture makes "1.5" parse the same whatever the machine's
                        ' locale.
                        If delay IsNot Nothing Then transition.Delay = Double.Parse(delay.InnerText, CultureInfo.InvariantCulture)
                        If role IsNot Nothing Then transition.Role = role.InnerText.Trim()
                        into.Transitions.Add(transition)
                  Next
                  For Each e As XmlElement In net.GetElementsByTagName("arc", "*")
                        Dim source As PNMLNode = find(nodes, e, "source"), target As PNMLNode = find(nodes, e, "target")
                        ' An arc whose source is a place becomes an input of its target
                        ' transition; any other arc becomes an output of its source transition.
                        If TypeOf source Is PNMLPlace Then
                              CType(target, PNMLTransition).Inputs.Add(source)
                        Else
                              CType(source, PNMLTransition).Outputs.Add(target)
                        End If
                  Next
                  Return into
            End Function

            ''' <summary>
            ''' Walks down the path by local name, taking the first matching child element at each
            ''' step. It returns Nothing as soon as a step finds no match, as for a node without
            ''' name/text.
            ''' </summary>
            Private Shared Function child(ByVal e As XmlElement, ByVal ParamArray path As String()) As XmlElement
                  For Each name As String In path
                        If e Is Nothing Then Return Nothing
                        e = e.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(c) c.LocalName = name)
                  Next
                  Return e
            End Function

            Private Shared Function named(ByVal node As PNMLNode, ByVal e As XmlElement, ByVal nodes As Dictionary(Of String, PNMLNode)) As PNMLNode
                  node.Id = e.GetAttribute("id")
                  Dim name As XmlElement = child(e, "name", "text")
                  ' Without name/text the id also serves as the display name.
                  node.Name = If(name Is Nothing, node.Id, name.InnerText)
                  nodes(node.Id) = node
                  Return node
            End Function

            Private Shared Function find(ByVal nodes As Dictionary(Of String, PNMLNode), ByVal arc As XmlElement, ByVal [end] As String) As PNMLNode
                  Dim id As String = arc.GetAttribute([end])
                  ' An arc end naming no node read so far fails the whole import with an
                  ' XmlException that names the arc.
                  If Not nodes.ContainsKey(id) Then Throw New XmlException("arc '" + arc.GetAttribute("id") + "' has an unknown " + [end] + " '" + id + "'")
                  Return nodes(id)
            End Function

      End Class

End Namespace
