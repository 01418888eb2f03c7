#!/bin/bash
# Stand-in for the host program (the laboratory's own program, not part of this project), which keeps its settings in
# the current user's registry. Writes them the way Mono keeps HKEY_CURRENT_USER on disk:
# $HOME/.mono/registry/CurrentUser/<key path in lower case>/values.xml, one <value name=.. type=..> per value.
# Values already there that are not named here (e.g. Api_Cli written by OwsSolrara) are kept.
#
# Usage: bash host_settings.sh [NAME=VALUE ...]     (HOME chooses whose registry)
#   EMPRESA       Datos (default value)            company code, default 01
#   DB            Datos\<EMPRESA>\1 "Data Source"  database file, default $HOME/Bralario Software/Datos/Psdb.mdb
#   EXPORT        eFac "Ruta"                      export folder (created), default $HOME/Bralario Software/Export
#   CERT PASS CN USAR_ALMACEN                      eFac "Cert" "Pass" "CN" "UsarAlmacen" (certificate for FirmaDigitalLib)
#   CODIGO LOG                                     Ws "codigo", "Log" (1 = log on)
#   URL API_KEY API_SECRET                         Fiskaly "Url" (the stand-in, http://127.0.0.1:PORT/api/v1), "Api_key", "Api_Pass"
#   DOC_CIF DOC_LEGALNAME DOC_TERRITORY DOC_PROV DOC_POB DOC_DIR DOC_CP   Fiskaly "Doc_*": the company's data
set -eu

EMPRESA=01
DB="$HOME/Bralario Software/Datos/Psdb.mdb"
EXPORT="$HOME/Bralario Software/Export"
CERT= ; PASS= ; CN= ; USAR_ALMACEN=0
CODIGO=01 ; LOG=1
URL=http://127.0.0.1:8700/api/v1 ; API_KEY=test_key ; API_SECRET=test_secret
DOC_CIF=B12345674 ; DOC_LEGALNAME="Laboratorio Demo SL" ; DOC_TERRITORY=SPAIN_OTHER
DOC_PROV=Madrid ; DOC_POB=Madrid ; DOC_DIR="Calle Mayor 5" ; DOC_CP=28001

for a in "$@"; do
    case "$a" in
        EMPRESA=*|DB=*|EXPORT=*|CERT=*|PASS=*|CN=*|USAR_ALMACEN=*|CODIGO=*|LOG=*|URL=*|API_KEY=*|API_SECRET=*|DOC_*=*)
            printf -v "${a%%=*}" '%s' "${a#*=}" ;;
        *) echo "host_settings.sh: unknown setting: $a" >&2; exit 2 ;;
    esac
done

ROOT="$HOME/.mono/registry/CurrentUser"
BASE="software/bralario software"

xml_escape() {
    local s=$1
    s=${s//&/&amp;}; s=${s//</&lt;}; s=${s//>/&gt;}; s=${s//\"/&quot;}
    printf '%s' "$s"
}

# set_value KEYPATH NAME TYPE VALUE   (KEYPATH below HKCU, any case; TYPE string or int)
set_value() {
    local dir="$ROOT/${1,,}" name=$2 type=$3 value
    value=$(xml_escape "$4")
    mkdir -p "$dir"
    local f="$dir/values.xml"
    [ -f "$f" ] || printf '<values>\n</values>\n' > "$f"
    # Drop an earlier value of that name (Mono writes one element over two lines), then add the new one.
    NAME="$(xml_escape "$name")" perl -0pi -e 's/<value name="\Q$ENV{NAME}\E"\s[^>]*>[^<]*<\/value>\n?//g' "$f"
    perl -0pi -e 's/<\/values>\s*$//' "$f"
    printf '<value name="%s"\ntype="%s">%s</value>\n</values>\n' "$(xml_escape "$name")" "$type" "$value" >> "$f"
}

DATOS="$BASE/ps acceso a datos/1.0/configuracion/datos"
SESION="$BASE/global/configuracion/sesion"

set_value "$DATOS" "" string "$EMPRESA"
set_value "$DATOS/$EMPRESA/1" "Data Source" string "$DB"

mkdir -p "$EXPORT"
set_value "$SESION/efac" Ruta string "$EXPORT"
set_value "$SESION/efac" Cert string "$CERT"
set_value "$SESION/efac" Pass string "$PASS"
set_value "$SESION/efac" CN string "$CN"
set_value "$SESION/efac" UsarAlmacen string "$USAR_ALMACEN"

set_value "$SESION/ws" codigo string "$CODIGO"
set_value "$SESION/ws" Log int "$LOG"

F="$SESION/fiskaly"
set_value "$F" Url string "$URL"
set_value "$F" Api_key string "$API_KEY"
set_value "$F" Api_Pass string "$API_SECRET"
set_value "$F" Doc_Cif string "$DOC_CIF"
set_value "$F" Doc_LegalName string "$DOC_LEGALNAME"
set_value "$F" Doc_Territory string "$DOC_TERRITORY"
set_value "$F" Doc_Prov string "$DOC_PROV"
set_value "$F" Doc_pob string "$DOC_POB"
set_value "$F" Doc_Dir string "$DOC_DIR"
set_value "$F" Doc_Cp string "$DOC_CP"

echo "Host settings written under $ROOT/$BASE"
