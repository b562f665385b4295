Namespace pub.Class_Log

    '日志级别 (namespace Class_Log 被 clsTUserMod 引用)
    Public Enum EnumLogLevel
        Information = 0
        [Error] = 1
    End Enum

End Namespace
