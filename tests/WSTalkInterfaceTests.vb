''' <summary>
''' Tests two WSTalkInterface helpers directly: dates packed and unpacked round-trip under a
''' month-first culture, and TrimNulls cuts a string at its first NUL.
''' </summary>
<TestFixture>
Public Class WSTalkInterfaceTests

    <Test, SetCulture("en-US")>
    Public Sub DatesPackAndComeBackInAMonthFirstCulture()
        Dim dt As Date = New Date(2001, 2, 3, 4, 5, 6)
        Assert.AreEqual(35006706, WSTalkInterface.WSDateFromDateTime(dt))
        Assert.AreEqual(dt, WSTalkInterface.DateTimeFromWSDate(35006706))
    End Sub

    <Test>
    Public Sub TrimNullsDropsEverythingFromTheFirstNul()
        Assert.AreEqual("Paddock", WSTalkInterface.TrimNulls("Paddock" & Chr(0) & "xx" & Chr(0)))
        Assert.AreEqual("", WSTalkInterface.TrimNulls(Chr(0) & "x"))
        Assert.AreEqual("no nul", WSTalkInterface.TrimNulls("no nul"))
    End Sub

End Class
