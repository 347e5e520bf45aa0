''' <summary>
''' Shared element names and catalogue IDs used when building GAEB catalogue XML.
''' </summary>
Friend Class clsGlobals

    '   GAEB related info
    Friend Const CS_miscellaneous = "miscellaneous"
    Friend Const CS_Ctlg = "Ctlg"
    Friend Const CS_CtlgId = "CtlgID"
    Friend Const CS_CtlgType = "CtlgType"
    Friend Const CS_CtlgName = "CtlgName"
    Friend Const CS_CtlgAssign = "CtlgAssign"
    Friend Const CS_CtlgCode = "CtlgCode"

    ''' <summary>
    ''' Member names are written as text, and their declared order fixes which Ctlg definitions get
    ''' inserted.
    ''' </summary>
    Friend Enum enumCtlgId
        DINSPEC91350_QtyLink
        idP3B_LocalityName
        idP3B_LocalityID
    End Enum


End Class
