Namespace My.Resources
    ' The resources that Module1 unpacks and uses, embedded by ApkChecker.vbproj under these names.
    Friend Module Resources
        Private Function ResourceStream(ByVal name As String) As Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(name)
        End Function

        Private Function ResourceBytes(ByVal name As String) As Byte()
            Using stream As Stream = ResourceStream(name), buffer As New MemoryStream()
                stream.CopyTo(buffer)
                Return buffer.ToArray()
            End Using
        End Function

        Friend ReadOnly Property apktool_3_0_1 As Byte()
            Get
                Return ResourceBytes("apktool_3_0_1")
            End Get
        End Property

        Friend ReadOnly Property aapt As Byte()
            Get
                Return ResourceBytes("aapt")
            End Get
        End Property

        Friend ReadOnly Property _7 As Byte()
            Get
                Return ResourceBytes("_7")
            End Get
        End Property

        Friend ReadOnly Property libwinpthread_1 As Byte()
            Get
                Return ResourceBytes("libwinpthread_1")
            End Get
        End Property

        Friend ReadOnly Property Newtonsoft_Json As Byte()
            Get
                Return ResourceBytes("Newtonsoft_Json")
            End Get
        End Property

        Friend ReadOnly Property a_removebg_preview As Bitmap
            Get
                Return New Bitmap(ResourceStream("a_removebg_preview"))
            End Get
        End Property
    End Module
End Namespace
