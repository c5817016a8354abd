Partial Class frmUpgrades


End Class
