' Two data file formats; XML is implicitly 0, CSV 1.
Namespace data_process
    Public Enum FileMode
        XML
        CSV
    End Enum
End Namespace
