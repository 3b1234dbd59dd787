#!/usr/bin/env bash
# Stand-in for the converter suite's cad_run.cmd.
#   cad_run.cmd SolidWorks_JT|JT_SolidWorks -l LISTFILE
#   cad_run.cmd SolidWorks_JT|JT_SolidWorks -i IN -o OUT [-c CONFIG] [plmxml_only]
# The configurations of a direction are the files config/DIRECTION/NAME.cfg of the install, each
# holding its description; Default always exists. A JT names the parts it holds ("part PATH"
# lines), a PLMXML names them as ProductInstance locations, and an assembly written for SolidWorks
# lists them one a line.
direction=$1
configs=$(dirname "$0")/../config/$direction
[ -d "$configs" ] || { echo "cad_run: unknown direction $direction" >&2; exit 1; }
shift
while [ $# -gt 0 ]; do
  case $1 in
    -l) list=$2; shift;;
    -i) in=$2; shift;;
    -o) out=$2; shift;;
    -c) config=$2; shift;;
    plmxml_only) plmxml=1;;
  esac
  shift
done
if [ -n "$list" ]; then
  for f in "$configs"/*.cfg; do
    printf '%s"%s\r\n' "$(basename "$f" .cfg)" "$(head -n 1 "$f")"
  done > "$list"
  exit 0
fi
[ -f "$in" ] || { echo "cad_run: no input $in" >&2; exit 1; }
config=${config:-Default}
[ "$config" = Default ] || [ -f "$configs/$config.cfg" ] || { echo "cad_run: unknown configuration $config" >&2; exit 1; }

parts() { # the parts of a SolidWorks model: itself, or an assembly's components, nested
  if [[ ${1,,} == *.sldasm ]]; then
    local line
    while IFS= read -r line || [ -n "$line" ]; do
      line=${line%$'\r'}
      [ -n "$line" ] || continue
      [[ $line == /* ]] || line=$(dirname "$1")/$line
      parts "$(realpath -m "$line")"
    done < "$1"
  else
    echo "$1"
  fi
}

if [ "$direction" = SolidWorks_JT ]; then
  if [ -n "$plmxml" ]; then
    { echo "<PLMXML source=\"$in\" configuration=\"$config\">"
      parts "$in" | sed 's|.*|  <ProductInstance location="&"/>|'
      echo "</PLMXML>"; } > "$out"
  else
    { echo "JT source=$in configuration=$config"; parts "$in" | sed 's/^/part /'; } > "$out"
  fi
elif [[ ${in,,} == *.plmxml ]]; then
  grep -o 'location="[^"]*"' "$in" | sed 's/^location="\(.*\)"$/\1/' > "$out"
else
  sed -n 's/^part //p' "$in" > "$out"
fi
