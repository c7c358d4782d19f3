# Sourced by the start lines and the tests: where the Windows stand-ins keep their state.
#   . ./environment.sh [folder]     (default: ./run)
state=$(realpath -m "${1:-run}")
mkdir -p "$state/registry" "$state/eventlog"
export MONO_REGISTRY_PATH="$state/registry"          # Microsoft.Win32.Registry (Wscript.Shell, StdRegProv)
export MONO_EVENTLOG_TYPE="local:$state/eventlog"    # System.Diagnostics.EventLog (Win32_NTLogEvent)
export MONO_IOMAP=all                                # the code's backslash paths
export HEALTHMONITOR_SERVICES="${HEALTHMONITOR_SERVICES:-$(realpath stubs/services.txt)}"  # Win32_Service
export NETSEND_LOG="$state/netsend.log"              # the `net send` stand-in's output
export SERVICE_CONTROL_DIR="$state/services"         # the service manager stand-in's control folder
export SERVICE_EXE_HEALTHMONITOR="${SERVICE_EXE_HEALTHMONITOR:-$(realpath 002_HealthMonitor/src/bin/Debug/net48/HealthMonitor.exe)}"
export PATH="$(realpath stubs):$PATH"                # stubs/net
