REM ‹Žº‚©‚ç˜L‰º‚ð’Ê‚Á‚ÄŠK’i‚Ü‚Å‚Ì•àsŒo˜H‚ð•`‚­
REM #jww
REM #cd
REM #h1
REM #e
WindowsAppJwwPlanCHK.exe route
