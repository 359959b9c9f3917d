REM 壁をハッチングする
REM #jww
REM #cd
REM #h1
REM #e
WindowsAppJwwPlanCHK.exe hatch
