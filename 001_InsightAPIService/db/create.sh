#!/usr/bin/env bash
# Creates the sample database insight.db (next to this script) with sqlite3 from schema.sql,
# procedures.sql and sample.sql, and stores its connection string where the service reads it:
# registry value DataConnectionString of HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Video Insight\Insight API
# (Mono keeps HKEY_LOCAL_MACHINE in /etc/mono/registry, which needs root; as another user export
# MONO_REGISTRY_PATH=$HOME/.mono/registry for this script and for the service).
set -euo pipefail
cd "$(dirname "$0")"
dir="$(pwd)"
rm -f insight.db.new
cat schema.sql procedures.sql sample.sql | sqlite3 -bail insight.db.new
sqlite3 -bail insight.db.new "UPDATE Layout SET CameraList = replace(CameraList, '@DBDIR@', '${dir//\'/\'\'}');"
mv -f insight.db.new insight.db
CONNECTION_STRING="Data Source=$dir/insight.db;Version=3;" csharp -e '
  var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Wow6432Node\Video Insight\Insight API");
  key.SetValue("DataConnectionString", System.Environment.GetEnvironmentVariable("CONNECTION_STRING"));
  key.Close();'
echo "Created $dir/insight.db; DataConnectionString = Data Source=$dir/insight.db;Version=3;"
