' Stand-in for the licensing library TreeksLicensingLibrary2 (EasyIntegration.TLLInterface). It ALWAYS
' refuses: MyLicense is always Nothing, Register loads nothing and ActivateSerial answers with a refusal.
' No key, file, setting or date makes it accept.

Namespace TreeksLicensingLibrary2.EasyIntegration

    ''' <summary>The licence record type reached through MyLicense. No instance is ever made.</summary>
    Public Class License
        Public ReadOnly Property ExpirationDateEnabled As Boolean
        Public ReadOnly Property IsDemo As Boolean
        Public ReadOnly Property ExpirationDate As String
        Public ReadOnly Property SerialNumber As String
        ''' <summary>Licensed number of delay units (read by Helpers.GetPlayerCount).</summary>
        Public ReadOnly Property Quantity As Integer

        Private Sub New()
        End Sub
    End Class

    Public Class TLLInterface
        Public Const Refusal As String = "Your license has been revoked. Please contact support."

        Public Sub New(initChunk As Byte(), key As String, flag As Boolean)
        End Sub

        ''' <summary>Always Nothing: no licence is ever loaded.</summary>
        Public ReadOnly Property MyLicense As License
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Loads nothing: every licence file is refused.</summary>
        Public Sub Register(licenceFile As String)
        End Sub

        ''' <summary>Every activation is refused.</summary>
        Public Function ActivateSerial(serial As String, a As String, b As String, c As String) As String
            Return Refusal
        End Function
    End Class

End Namespace
