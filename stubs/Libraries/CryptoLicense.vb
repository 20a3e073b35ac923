' Stand-in for LogicNP.CryptoLicensing, which is not served: a licence check that always refuses. The machine
' code it reports is new on every read, so it never matches a station's activation key.
Namespace LogicNP.CryptoLicensing

    Public Class CryptoLicense

        Public Sub New(licenseCode As String, validationKey As String)
        End Sub

        Public ReadOnly Property MachineCodeAsString As String
            Get
                Return Guid.NewGuid().ToString("N")
            End Get
        End Property

    End Class

End Namespace
