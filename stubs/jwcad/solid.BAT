REM 壁をソリッドで塗る（三角形に分割）
REM #jww
REM #cd
REM #h1
REM #e
WindowsAppJwwPlanCHK.exe solid
