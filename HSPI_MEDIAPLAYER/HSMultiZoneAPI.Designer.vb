<Serializable()> Public Class HSMultiZoneAPI

End Class
