# Sourced by the README's commands and .ci/run: the environment in which SelleVik runs on these
# machines (see ../shared/SCOPE.md): the Arabic culture, backslash paths, a Temp folder, Mono's
# registry stand-in for HKLM and the shutdown stand-in first on PATH.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
export LANG=ar_SY.UTF-8 MONO_IOMAP=all Computername=${Computername:-$(hostname)}
export Temp=${Temp:-/tmp/sellevik-temp}
export TEMP=$Temp temp=$Temp MONO_REGISTRY_PATH=$stubs/registry PATH=$stubs/bin:$PATH
mkdir -p "$Temp"
