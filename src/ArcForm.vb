''' <summary>
''' Its LoadingLabel shows " Loading Sales ", refreshed every 100 archive lines by
''' saleslistArchiveload.
''' </summary>
Public Class ArcForm

End Class
