Partial Class BaseMineralALaCarte
End Class
