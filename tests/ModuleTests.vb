Public Class ModuleTests

    ''' <summary>
    ''' AUC integrates each column against the time column by the trapezoidal rule; Maximum finds
    ''' the first row of a column's peak.
    ''' </summary>
    <Fact>
    Public Sub AUCAndMaximumOverATable()
        Dim data(,) As Double = {{0, 1, 0}, {2, 3, 5}, {4, 3, 5}}

        Dim area() As Double = AUC(data, 0, 2, 2)
        Assert.Equal({0.0, 10.0, 15.0}, area)

        Dim peak() As Double = Maximum(data, 0, 2, 2)
        Assert.Equal({1.0, 5.0}, peak)
    End Sub

End Class
