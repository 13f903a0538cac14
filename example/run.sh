#!/bin/bash
# Runs every request file through the example, in the order of a hold's life, with balance
# enquiries between: hold, modify, release, transfer, an unknown account and an unknown mode.
set -e
cd "$(dirname "$0")/.."
dotnet build example -v q -nologo >/dev/null
for job in "3 balance" "4 hold" "26 modify" "3 balance" "5 release" "3 balance" "3 balance-credit" \
           "6 transfer" "3 balance" "3 balance-credit" "3 balance-unknown" "99 balance"; do
    set -- $job
    echo "mode $1, $2.xml:"
    dotnet run --no-build --project example -- "$1" "example/requests/$2.xml"
done
