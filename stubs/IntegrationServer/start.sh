#!/bin/bash
# Starts the accounting services stand-in (24SevenOffice SOAP, e-conomic, Tripletex, PowerOffice Go, Visma eAccounting, Fiken, Uni Economy) on 127.0.0.1:8731 (or port $1).
cd "$(dirname "$0")/../.."
dotnet build stubs/IntegrationServer/IntegrationServer.csproj -v q -nologo >/dev/null || exit 1
exec mono bin/IntegrationServer/IntegrationServer.exe "${1:-8731}"
