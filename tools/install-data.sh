#!/usr/bin/env bash
# Installs each program's runtime data folder where it reads it (CommonApplicationData, /usr/share under Mono).
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
install_part() {
    local src="$top/$1/data" dest="/usr/share/Dalbeno/$2"
    mkdir -p "$dest"
    cp -r "$src/." "$dest/"
    if [ -f "$dest/Template.sql" ]; then
        rm -f "$dest/Template.mdb"
        sqlite3 "$dest/Template.mdb" < "$dest/Template.sql"
        rm "$dest/Template.sql"
    fi
}
install_part 002_itdalbenonorratraCxf2ShapeConver Cxf2ShapeConverter
install_part 001_itdalbenonorratraCxfNorlebexConv CxfNorlebexConverter
