' AlveNo Paketdatei: Version und Modulmenü
[pkg:100]1.0.0
[Module]
	[Teil #: Berechnung]
		[Programmkern laden][WMwm]wm.xlam
		[Programmkern über WMRun starten][XLMacroPlay]RUN wm_execute WMRun.exe, wm.xlam
		-----
		[Materialdaten als Tabelle][XLDatabase]RUN wm_view wm-material.csv,
	[Teil #: Werkzeuge]
		[Paketdatei bearbeiten]RUN wm_execute notepad.exe, wm-paket.bas
		[Materialdaten bearbeiten]RUN wm_execute notepad.exe, wm-material.csv
[Ende]
