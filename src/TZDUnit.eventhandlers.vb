''' <summary>
''' Callback signature for handing on one piece of text output.
''' </summary>
Public Delegate Sub OutputHandler(ByVal text As String)
