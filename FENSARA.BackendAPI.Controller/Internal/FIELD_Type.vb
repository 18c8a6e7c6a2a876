' Gives each field format a fixed integer code, with groups for basic numeric and string formats,
' date and time formats, currency and other formats, and then the L-prefixed formats.
Namespace Internal
    Friend Enum FIELD_Type
        fmt_A = 1
        fmt_AHEX = 2
        fmt_COMMA = 3
        fmt_DOLLAR = 4
        fmt_F = 5
        fmt_IB = 6
        fmt_IBHEX = 7
        fmt_P = 8
        fmt_PIB = 9
        fmt_PK = 10
        fmt_RB = 11
        fmt_RBHEX = 12
        ''' <summary>
        ''' Codes jump from 12 to 15 and from 17 to 20, so an array indexed by code has gaps.
        ''' </summary>
        fmt_Z = 15
        fmt_N = 16
        fmt_E = 17

        ''' <summary>
        ''' Codes 20 to 30 are date and time formats, but EDATE and SDATE at 38 and 39 are dates
        ''' too, so a range check alone misses them.
        ''' </summary>
        fmt_DATE = 20
        fmt_TIME = 21
        fmt_DATETIME = 22
        fmt_ADATE = 23
        fmt_JDATE = 24
        fmt_DTIME = 25
        fmt_WKDAY = 26
        fmt_MONTH = 27
        fmt_MOYR = 28
        fmt_QYR = 29
        fmt_WKYR = 30

        fmt_PERCENT = 31
        fmt_DOT = 32
        fmt_CCA = 33
        fmt_CCB = 34
        fmt_CCC = 35
        fmt_CCD = 36
        fmt_CCE = 37
        fmt_EDATE = 38
        fmt_SDATE = 39
        fmt_G = 40

        ''' <summary>
        ''' The fmt_L members run without gaps from 41 to 53.
        ''' </summary>
        fmt_LNUMBER = 41
        fmt_LDATE = 42
        fmt_LTIME = 43
        fmt_LCA = 44
        fmt_LCB = 45
        fmt_LCC = 46
        fmt_LCD = 47
        fmt_LCE = 48
        fmt_LCF = 49
        fmt_LCG = 50
        fmt_LCH = 51
        fmt_LCI = 52
        fmt_LCJ = 53
    End Enum
End Namespace
