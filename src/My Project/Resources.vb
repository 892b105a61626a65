Namespace My.Resources
    ''' <summary>
    ''' The project's resources, embedded in the assembly under their file names.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property J2_Deli_Butcher As Drawing.Bitmap
            Get
                Return New Drawing.Bitmap(GetType(PI).Assembly.GetManifestResourceStream("J2_Deli_Butcher.png"))
            End Get
        End Property
    End Module
End Namespace
