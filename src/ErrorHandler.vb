''' <summary>
''' Класс для работы с ошибками
''' </summary>
Public Class ErrorHandler


End Class
