' Contract for packing a folder into an archive file and unpacking one, with optional include and
' exclude filename masks.
Namespace ClientCommunication.Compression
   Public Interface ICompression
      ReadOnly Property DesiredArchiveFileExtension() As String
      Sub Compress(sourceDP As String, zipDPNE As String)
      Sub Compress(sourceDP As String, archiveDPNE As String, includeFilemasks As IEnumerable(Of String), excludeFilemasks As IEnumerable(Of String))
      Sub Decompress(archiveDPNE As String, destinationDP As String)
   End Interface

End Namespace
