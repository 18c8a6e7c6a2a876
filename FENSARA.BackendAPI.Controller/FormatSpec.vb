''' <summary>
''' Lists the kinds of reported values, from coefficients and counts to percents, significances and
''' sums.
''' </summary>
Public Enum FormatSpec
    Coefficient
    CoefficientSE
    CoefficientVar
    Correlation
    GeneralStat
    Mean
    Count
    Percent
    PercentNoSign
    Proportion
    Significance
    Residual
    Variable
    StdDev
    Difference
    Sum
End Enum
