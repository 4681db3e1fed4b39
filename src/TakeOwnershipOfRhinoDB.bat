@echo off
rem Takes ownership of the database folder C:\RhinoDB and grants full access to it, so that its
rem files can be copied and zipped.
takeown /f "C:\RhinoDB" /r /d y
icacls "C:\RhinoDB" /grant Everyone:(OI)(CI)F /t
