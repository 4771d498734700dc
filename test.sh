#!/usr/bin/env bash
# Builds every part and runs the tests under Mono, in a virtual 480x640 screen (a VGA phone held upright).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Widgets.slnx -nologo -v quiet
LANG=C timeout 1200 xvfb-run -a -s "-screen 0 480x640x24" mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/WidgetTests.dll -noshadow
