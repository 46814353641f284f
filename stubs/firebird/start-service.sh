#!/bin/bash
# Registers bin/fbserver.exe, the stand-in that runs Debian's Firebird server, as the Windows service
# FirebirdServerDefaultInstance with the service control manager stand-in (sc.exe), and starts it.
# SC names that sc.exe; by default it is the one that the build leaves beside MassBackup.exe.
here=$(cd "$(dirname "$0")" && pwd)
sc=${SC:-$here/../../001_MassBackup/src/bin/Debug/net48/sc.exe}
export MONO_IOMAP=all
mono "$sc" create FirebirdServerDefaultInstance binPath= "\"$here\\bin\\fbserver.exe\" -s DefaultInstance" &&
  mono "$sc" start FirebirdServerDefaultInstance
