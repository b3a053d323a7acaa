''' <summary>
''' The record sent to the OnBase IL; the member names are the JSON field names.
''' </summary>
Public Class OnBaseDokument
    Public dokumentTyp As String
    Public bpNummer As String
    Public personNummer As String
    Public dokumentDatum As String
    Public dateiTyp As String
    Public dokumentDatei As String
    Public attributes As List(Of attribute)
End Class

Public Class attribute
    Public fieldname As String
    Public fieldvalue As String
End Class
