' Holds one program-wide Boolean flag, which stays False until code sets it.
#Region "BLcodeModule"
Module BLcodeModule


#Region "Global declarations"

    Public OverallSuccess As Boolean

#End Region

End Module
#End Region
