start_bg sqlserver 14330 dotnet "$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$RUN/sqldata" "$ROOT/db/schema.sql" 14330
