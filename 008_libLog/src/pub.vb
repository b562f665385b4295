Namespace pub

    '日志种类 (namespace libLog.pub 被 bizSpxx.pub 引用)
    Public Enum EnumLogKind
        Information = 0
        [Error] = 1
    End Enum

End Namespace
