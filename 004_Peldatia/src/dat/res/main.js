// Extra scripts of the conjugation page (none needed by the programs here).
