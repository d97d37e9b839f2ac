#!/usr/bin/env bash
# Stand-in for the bank server's update folder D:\Forall (or the share in its place), where the
# self-update (remoteFileName) looks for "<program name>(<version>).7z". Makes it, empty, in the
# given working folder (default: the current one). Under MONO_IOMAP=all, Directory.GetFiles reads
# "D:\Forall" as one name, while FileCopy reads "D:\Forall\x.7z" as D:/Forall/x.7z: the folder
# D:/Forall and a link named D:\Forall to it serve both.
set -e
cd "${1:-.}"
mkdir -p 'D:/Forall'
ln -sfn 'D:/Forall' 'D:\Forall'
