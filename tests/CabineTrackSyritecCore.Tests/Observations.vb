Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.RFID.EpcGlobal

''' <summary>
''' Observations of the tags the stations read (layouts in README.md).
''' </summary>
Friend Module Observations

    ''' <summary>
    ''' For example, SeqNo 1001 gives "C10F4131", then "0000001001", then 14 zeros: 32 hex
    ''' characters in all.
    ''' </summary>
    Friend Function ItemTag(SeqNo As Integer) As String
        Return "C10F4131" & SeqNo.ToString("D10") & New String("0"c, 14)
    End Function

    Friend Function LabelTag(Label As String) As String
        ' The label is left-padded with zeros to 18 characters, so the result is 4 + 18 + 10 = 32
        ' characters long.
        Return "C20A" & Label.PadLeft(18, "0"c) & New String("0"c, 10)
    End Function

    Friend Function Read(TagHex As String, Optional Time As Date = #12/15/2026 10:00:00#) As Observation
        Return New Observation With {.TagId = New TagId(TagHex), .EPCData = TagHex, .ObservationTime = Time, .UserId = "SCANNER1", .Antenna = 1}
    End Function

End Module
