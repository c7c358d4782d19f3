# Sourced by the start lines and the tests: where the Windows stand-ins keep their state.
#   . ./environment.sh [folder]     (default: ./run)
state=$(realpath -m "${1:-run}")
mkdir -p "$state/registry" "$state/eventlog"
export MONO_REGISTRY_PATH="$state/registry"          # Microsoft.Win32.Registry (Wscript.Shell, StdRegProv)
export MONO_EVENTLOG_TYPE="local:$state/eventlog"    # System.Diagnostics.EventLog (Win32_NTLogEvent)
export MONO_IOMAP=all                                # the code's backslash paths
export HEALTHMONITOR_SERVICES="${HEALTHMONITOR_SERVICES:-$(realpath stubs/services.txt)}"  # Win32_Service
