Friend Class clsPDF

End Class
