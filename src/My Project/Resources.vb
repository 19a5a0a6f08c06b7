Namespace My.Resources
    ''' <summary>
    ''' The project's resources: its logo is the embedded Pricing_J2_Software.png beside this file.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property Pricing_J2_Software As Bitmap
            Get
                Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("Pricing_J2_Software.png"))
            End Get
        End Property
    End Module
End Namespace
