Module Program
    Sub Main(OpenArgs As String())
        Dim Rec As New Record(OpenArgs)
        AddHandler Rec.Record_Close, Sub()
                                         Rec.CD?.WC_Collect()
                                         Rec.AD?.WC_Collect()
                                         Environment.Exit(0)
                                     End Sub
        ' Record works on its timer threads until it raises Record_Close.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
