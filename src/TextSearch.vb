Friend Class TextSearch
End Class
