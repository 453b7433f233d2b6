Namespace SensorsLibrary
Friend Class FilteredData
    Private init As Boolean = False

    ''' <summary>
    ''' Sliding windows of 5 raw values and 3 means. Index 0 is the oldest and the last index the
    ''' newest.
    ''' </summary>
    Private rawvalues(4) As Double 'all the raw data
    Private rawvariations(4) As Double 'the difference of the 5 last subsequent raw data value
    Private meanvalues(2) As Double 'the mean inclusive and before this data: 0 raw data - 1 raw data - current raw data
    Private meanvaluestimestamps(2) As DateTime 'the acquisition time of mean values
    Private meanvariations(2) As Double 'the difference of the 3 last subsequent raw data mean value

    Friend ReadOnly Property MeanValue As Double
        Get
            Return meanvalues(2)
        End Get
    End Property
    Friend ReadOnly Property MeanVariation As Double
        Get
            Return meanvariations(2)
        End Get
    End Property

    Friend Sub NewData(val As Double)
        ' The first sample fills every slot, so the mean equals it and all rates start at 0.
        If init = False Then
            init = True
            For i = 0 To 4
                rawvalues(i) = val
                rawvariations(i) = 0
            Next
            For i = 0 To 2
                meanvalues(i) = val
                meanvaluestimestamps(i) = Now
                meanvariations(i) = 0
            Next
        Else
            'first step
            For i = 0 To 3
                rawvalues(i) = rawvalues(i + 1)
                rawvariations(i) = rawvariations(i + 1)
            Next
            For i = 0 To 1
                meanvalues(i) = meanvalues(i + 1)
                meanvaluestimestamps(i) = meanvaluestimestamps(i + 1)
                meanvariations(i) = meanvariations(i + 1)
            Next
            'add the newest value 
            rawvalues(4) = val 'the value
            meanvalues(2) = GetWeightedMean(rawvalues) 'the mean
            meanvaluestimestamps(2) = Now 'its timestamp as now

            Dim deltat As TimeSpan = meanvaluestimestamps(2).Subtract(meanvaluestimestamps(0))
            Dim tauh As Double = deltat.TotalMinutes / 2

            'check for 0 division the rate of change
            If tauh > 0 Then
                ' Three-point backward difference per minute; tauh is the mean spacing. Means 10,
                ' 11, 12 one minute apart give tauh 1 and (36 - 44 + 10) / 2 = 1.
                rawvariations(4) = (3 * meanvalues(2) - 4 * meanvalues(1) + meanvalues(0)) / (2 * tauh) 'the variation first order rate filter
            Else
                rawvariations(4) = 0
            End If

            meanvariations(2) = GetWeightedMean(rawvariations) 'the mean

        End If
    End Sub

    ''' <summary>
    ''' Weights run 1 to n, so the newest value counts most. For five values the weights sum to 15,
    ''' and 0, 0, 0, 0, 15 gives 75 / 15 = 5.
    ''' </summary>
    Private Function GetWeightedMean(values() As Double) As Double
        Dim weightedsum As Double = 0
        Dim weightsum As Double = 0
        For i = 0 To values.Length - 1
            weightedsum += (i + 1) * values(i)
            weightsum += (i + 1)
        Next
        Return weightedsum / weightsum
    End Function


End Class
End Namespace
