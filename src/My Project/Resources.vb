Namespace My.Resources

    ' Resources  -----------------------------------
    ' The control's bitmap, embedded as ABComNet.bmp; the toolbox bitmap is the same resource.
    Friend Module Resources

        Friend ReadOnly Property ABComNet() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(GetType(ABCom).Assembly.GetManifestResourceStream("ABComNet.ABComNet.bmp"))
            End Get
        End Property

    End Module

End Namespace
