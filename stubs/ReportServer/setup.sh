#!/bin/bash
# Stand-in for a Reporting Services installation, for the installer (002) to find and edit:
# lays out a report server folder (RSReportServer.config, rssrvpolicy.config, an empty bin) and
# writes the registry values the installer's LoadSettings reads into mono's file registry
# (LocalMachine under $MONO_REGISTRY_PATH, CurrentUser under $HOME/.mono/registry), and registers
# the ReportServer service for the net.exe stand-in beside this script.
#
# usage: MONO_REGISTRY_PATH=... HOME=... setup.sh FOLDER [--version V] [--sp1 True|False] [--no-sql] [--no-rs]
#   FOLDER         the report server folder to create (RSConfigFilePath points into it, with backslashes)
#   --version V    Reporting Services version (default 9.00.1399.00)
#   --sp1 VALUE    write SP1Installed (by default none is written, so the version decides)
#   --no-sql       leave out SQL Server's SQLPath;  --no-rs  leave out Reporting Services
set -euo pipefail
: "${MONO_REGISTRY_PATH:?set MONO_REGISTRY_PATH to the stand-in machine registry folder}"
folder=${1:?usage: setup.sh FOLDER [--version V] [--sp1 True|False] [--no-sql] [--no-rs]}; shift
version=9.00.1399.00 sp1= sql=1 rs=1
while [ $# -gt 0 ]; do
  case $1 in
    --version) version=$2; shift ;;
    --sp1) sp1=$2; shift ;;
    --no-sql) sql= ;;
    --no-rs) rs= ;;
    *) echo "unknown option $1" >&2; exit 1 ;;
  esac
  shift
done
mkdir -p "$folder"; folder=$(cd "$folder" && pwd)
win=${folder//\//\\}

# value HIVE-FOLDER KEY NAME VALUE: one string value; mono keeps a key as a lower-cased folder with values.xml.
value() {
  local dir="$1/$(echo "${2//\\//}" | tr '[:upper:]' '[:lower:]')"
  mkdir -p "$dir"
  [ -f "$dir/values.xml" ] || echo '<values>' > "$dir/values.xml"
  sed -i '/^<\/values>$/d' "$dir/values.xml"
  printf '<value name="%s"\ntype="string">%s</value>\n</values>\n' "$3" "$4" >> "$dir/values.xml"
}
lm="$MONO_REGISTRY_PATH/LocalMachine" cu="$HOME/.mono/registry/CurrentUser"
rm -rf "$lm/software/microsoft/mssqlserver" "$lm/software/microsoft/microsoft sql server" \
       "$lm/system/currentcontrolset/services/reportserver" "$cu/software/microsoft/microsoft sql server/services/reportserver" \
       "$MONO_REGISTRY_PATH/net.log"
mkdir -p "$cu"

[ -n "$sql" ] && value "$lm" 'SOFTWARE\Microsoft\MSSQLServer\Setup' SQLPath "$win\\MSSQL"
if [ -n "$rs" ]; then
  value "$lm" 'SOFTWARE\Microsoft\Microsoft SQL Server\80\Reporting Services' RSConfigFilePath "$win\\RSReportServer.config"
  value "$lm" 'SOFTWARE\Microsoft\Microsoft SQL Server\Reporting Services' Version "$version"
  [ -n "$sp1" ] && value "$lm" 'SOFTWARE\Microsoft\Microsoft SQL Server\80\Reporting Services' SP1Installed "$sp1"
  value "$lm" 'SOFTWARE\Microsoft\Microsoft SQL Server\Services\ReportServer' Name ReportServer
  value "$lm" 'SYSTEM\CurrentControlSet\Services\ReportServer' DisplayName 'Report Server'
fi

rm -rf "$folder/bin"; mkdir -p "$folder/bin"
cat > "$folder/RSReportServer.config" <<'XML'
<Configuration>
  <Extensions>
    <Data>
      <Extension Name="SQL" Type="Microsoft.ReportingServices.DataExtensions.SqlConnectionWrapper,Microsoft.ReportingServices.DataExtensions" />
    </Data>
  </Extensions>
</Configuration>
XML
cat > "$folder/rssrvpolicy.config" <<'XML'
<configuration>
  <mscorlib>
    <security>
      <policy>
        <PolicyLevel version="1">
          <CodeGroup class="FirstMatchCodeGroup" version="1" PermissionSetName="Nothing">
            <IMembershipCondition class="AllMembershipCondition" version="1" />
            <CodeGroup class="FirstMatchCodeGroup" version="1" PermissionSetName="Execution" Description="My Computer code may run.">
              <IMembershipCondition class="ZoneMembershipCondition" version="1" Zone="MyComputer" />
            </CodeGroup>
          </CodeGroup>
        </PolicyLevel>
      </policy>
    </security>
  </mscorlib>
</configuration>
XML
echo "Report server folder $folder; registry under $MONO_REGISTRY_PATH and $cu"
