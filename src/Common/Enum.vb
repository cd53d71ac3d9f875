Option Explicit On
Option Strict On
Namespace Common

End Namespace
