Imports DalleNix.Common
Imports DalleNix.GALMEREXServer

Namespace DalleNixTests
    ''' <summary>
    ''' Checks two DalleNix model paths: a contestant that is serialised with ToAddString, wrapped
    ''' in an mServerMessage and rebuilt from its Payload; and mBaseTag, which parses raw reader
    ''' lines into a tag type, a tag ID and a time.
    ''' </summary>
    Public Class ModelTests

        <Fact>
        Public Sub ContestantPayloadRoundTripKeepsCheckpoints()
            Dim c As New mContestantObject With {.BibNumber = 12, .FirstName = "Ann", .LastName = "Lee",
                                                 .Distance = "10K", .ResultTimespan = TimeSpan.FromMinutes(41)}
            c.Checkpoints.Add(New mCheckpointObject("5K", "20:05", New TimeSpan(0, 20, 5)))
            c.Checkpoints.Add(New mCheckpointObject("Finish", "", TimeSpan.Zero))

            ' The message is expected to recognise the AddContestant command from the ToAddString
            ' text, and its Payload is what the mContestantObject constructor reads back.
            Dim msg As New mServerMessage(0, c.ToAddString)
            Assert.Equal(GALMEREXCommandType.AddContestant, msg.GALMEREXCommand)
            Dim r As New mContestantObject(msg.Payload)

            Assert.Equal("Ann Lee", r.FullName)
            ' A result of 41 minutes is expected without an hours field, as minutes and seconds
            ' only.
            Assert.Equal("41:00", r.Result)
            Assert.Equal(2, r.Checkpoints.Count)
            Assert.Equal(New TimeSpan(0, 20, 5), r.Checkpoints(0).CheckpointResultTimespan)
            Assert.Equal("20:05", r.Checkpoints(0).CheckpointResult)
            ' The expected value counts one of the two checkpoints and shows the 5K time, because
            ' Finish was added with an empty result and a zero time.
            Assert.Equal("1/2 20:05", r.LapcounterDisplayString)
        End Sub

        <Fact>
        Public Sub FinishLineGivesTagIdAndTime()
            ' tag hex at 5-16, time YYMMDDhhmmss + hex hundredths at 21-34
            Dim t As New mBaseTag("aa01" & "0000000000ff" & "0000" & "25031509304520" & "00", "5K")
            Assert.Equal(enumTagType.FinishTag, t.TagType)
            Assert.Equal(255L, t.TagID)
            ' Trace: 250315 gives 2025-03-15 and 093045 gives 09:30:45. The hundredths are hex 20,
            ' which is 32 hundredths and so 320 ms.
            Assert.Equal(New DateTime(2025, 3, 15, 9, 30, 45, 320), t.TagTime)
            Assert.False(t.IsManualTag)
            ' ToString is expected to start with the tag hex, then "::", then the location passed
            ' as the second constructor argument.
            Assert.StartsWith("0000000000ff::5K::", t.ToString)
        End Sub

        <Fact>
        Public Sub StartLineManualMarkAndWrongLength()
            ' A start line has a different layout: "ab01" and four zeros, the date 250315, "00",
            ' the time 093045, then hex 20 for 320 ms. It gives the same time as the finish line
            ' above.
            Dim s As New mBaseTag("ab010000" & "250315" & "00" & "093045" & "20" & "000000")
            Assert.Equal(enumTagType.StartTag, s.TagType)
            Assert.Equal(New DateTime(2025, 3, 15, 9, 30, 45, 320), s.TagTime)
            ' This line matches the finish line except for "aa99" in place of "aa01", and that
            ' difference alone marks it as manual.
            Assert.True(New mBaseTag("aa99" & "0000000000ff" & "0000" & "25031509304520" & "00").IsManualTag)
            ' A 16-character line is too short to hold a time, so its type stays Unknown.
            Assert.Equal(enumTagType.Unknown, New mBaseTag("aa010000000000ff").TagType)
        End Sub
    End Class
End Namespace
