Public Module Cleaner
End Module
