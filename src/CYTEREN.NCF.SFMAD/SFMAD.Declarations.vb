''' <summary>
''' 磁卡的載入器，繼承MAD類別
''' </summary>
''' <remarks></remarks>
Partial Public Class SFMAD
    Inherits MAD

    Private iAppSector As Int32     '應用密鑰扇區
    Private szAppUserKey As String  '應用使用密鑰
    Private szAppAdminKey As String '應用管理密鑰
    Private szMadAdminKey As String 'MAD管理密鑰
    Private szAppAID As String      '指定AID

    Private m_szModel As String     'the Mifare reader's model, found by AutoScan

    Public Const DEFAULT_SFP_AID As String = "4839"         'fingerprint data AID
    Public Const DEFAULT_SFP_ADMIN_KEY As String = "A0B0C0D0E0F0"
    Public Const DEFAULT_SFP_APP_KEY As String = "A1B1C1D1E1F1"
    Public Const DEFAULT_CT_MAD_AID As String = "4703"      'application AID of the CT version

    Public Sub New()
        Me.New(New MifareCard)
    End Sub

    Private Sub New(ByVal oCard As MifareCard)
        MyBase.New(New MifareReader(oCard), oCard)
        iAppSector = 1
        szAppAID = DEFAULT_CT_MAD_AID
        szAppUserKey = MifareCard.DEFAULT_NEWCARD_KEY
        szAppAdminKey = MifareCard.DEFAULT_NEWCARD_KEY
        szMadAdminKey = MifareCard.DEFAULT_NEWCARD_KEY
    End Sub

    Enum AssignCode
        APP_AID = 0
        FP_AID = 1
        CT_AID = 2
    End Enum

End Class
