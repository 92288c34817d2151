Namespace WarehouseProElectronicPoints
    ''' <summary>
    ''' Action code of a script step (column Opertype of EpointsScripts.xml), as Scripts.CheckForOperTypes writes it.
    ''' </summary>
    Public Enum ScriptCommand
        Add = 1
        Minus = 2
        SettlementPayment = 3
    End Enum

    ''' <summary>
    ''' Event code of a script step (column Action of EpointsScripts.xml), as Scripts.CheckForOperTypes writes it:
    ''' daily, Monday to Sunday, the first and the last day of the month.
    ''' </summary>
    Public Enum Schedule
        ByDay = 1
        ByWeek = 2
        ByRIAD = 3
        BySRDA = 4
        ByCHETV = 5
        ByPETAK = 6
        BySUBOTA = 7
        ByNEDELUA = 8
        ByManth = 9
        ByENDOFMOUNTH = 10
    End Enum
End Namespace
