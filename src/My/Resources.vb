Namespace My.Resources

    ''' <summary>The project's resources, embedded in the assembly.</summary>
    Friend Module Resources

        ''' <summary>The line's icon (lineGetIcon). The art is missing: a blank placeholder.</summary>
        Friend ReadOnly Property telephone As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("Tapi32Lib.telephone.ico"))
            End Get
        End Property

    End Module

End Namespace
