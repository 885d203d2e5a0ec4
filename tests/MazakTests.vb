Public Class MazakTests

    <Fact>
    Public Sub Check_Sum_is_the_last_two_hex_digits_of_the_character_sum()
        Dim Rs As New RS232Class
        Assert.Equal("83", Rs.Check_Sum(0, "AB"))
        Assert.Equal("2C", Rs.Check_Sum(0, StrDup(300, "A")))
    End Sub

End Class
