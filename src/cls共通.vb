Namespace cls共通
    ''' <summary>
    ''' 共通の税処理。本プログラムからは生成のみで、呼び出す処理はない
    ''' </summary>
    Public Class mclsTAX
    End Class

    ''' <summary>
    ''' 共通の JAN 管理。本プログラムからは生成のみで、呼び出す処理はない
    ''' </summary>
    Public Class mClsＪＡＮ管理
    End Class

    ''' <summary>
    ''' 共通の四捨五入処理。本プログラムからは生成のみで、呼び出す処理はない
    ''' </summary>
    Public Class mcls4Out5in
    End Class
End Namespace
