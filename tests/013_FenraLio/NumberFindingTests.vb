Imports FenraLio
Imports Xunit

''' <summary>
''' The rules the page's number search rests on: where a number starts (first or last) and where
''' it ends, with or without its unit.
''' </summary>
<Collection("The add-on's shared libraries")>
Public Class NumberFindingTests
    Implements IDisposable

    ''' <summary>The browser add-on as the browser starts it (no page yet): it loads the libraries.</summary>
    Private ReadOnly _bho As New iDMBHO

    Public Sub New()
        _bho.Init(Nothing, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _bho.Dispose()
    End Sub

    <Fact>
    Public Sub TheFirstOrTheLastNumberOfATextIsFound()
        Assert.Equal(7, mHTML.FirstNumericPosWithReverseParam("Sales 1,234 and 56", False))
        Assert.Equal(17, mHTML.FirstNumericPosWithReverseParam("Sales 1,234 and 56", True))
        Assert.Equal(7, mHTML.FirstNumericPosWithReverseParam("Up to 1,234.5 today", True))
        Assert.Equal(0, mHTML.FirstNumericPosWithReverseParam("no digits here", True))
    End Sub

    <Fact>
    Public Sub ANumberEndsBeforeItsUnitUnlessTheUnitIsTaken()
        Assert.Equal(6, mHTML.FirstNonNumericPos("1,234 million in 2020", _bho, True))
        Assert.Equal(14, mHTML.FirstNonNumericPos("1,234 million in 2020", _bho, False))
        Assert.Equal(6, mHTML.FirstNonNumericPos("12.5% of sales", _bho, False))
        ' A full stop after the number ends the sentence, not the number.
        Assert.Equal(4, mHTML.FirstNonNumericPos("250. Next", _bho, True))
    End Sub
End Class
