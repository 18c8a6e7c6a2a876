Namespace AssistType


    ''' <summary>
    ''' Values are explicit: the range forms are negative and the discrete forms run from 0 to 3.
    ''' </summary>
    Public Enum MissingFormat
        RANGE_DISCRETE_TYPE = -3
        RANGE_TYPE = -2
        DISCRETE_TYPE_0 = 0
        DISCRETE_TYPE_1 = 1
        DISCRETE_TYPE_2 = 2
        DISCRETE_TYPE_3 = 3
    End Enum


    Friend Enum FensaraLanguage
        de
        en
        es
        fr
        it
        ja
        ko
        pl
        ru
        zh_cn
        zh_tw
    End Enum

End Namespace
