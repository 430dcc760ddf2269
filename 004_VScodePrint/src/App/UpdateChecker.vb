Namespace App
Friend Class UpdateChecker


    Private WithEvents bwCheckUpdates As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Stays Nothing until a document is assigned, so check it before use.
    ''' </summary>
    Private doc As System.Xml.XmlDocument = Nothing

End Class
End Namespace
