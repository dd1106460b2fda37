#!/usr/bin/env python3
"""Writes the sample vehicle database data/dbecold.db, the same as data/dbecold_tec.db (the database the
TecDoc search opens), and its TecDoc index data/dbecold_tec.txt (start.sh copies data/ to NANDFlash/ac).

dbecold.db is in the big-endian layout that modDb.vb reads (TypeDB 1: below 10, so no activation code and
plain strings). Run: python3 mkdb.py   (the committed files must stay what this writes: git diff shows it)
  header, 44 bytes: TypeDB u16, VersioneDB u16 (10 = 1.0), DimDB u32 (file size), DimAreaPtr u32 (44),
    then u32 pointers: MSGValori, SelezioneAuto, DatiAuto, Diagnostica_1105 (0), Diagnostica, Esiti,
    MSGLingua, TblBlockMsg (0)
  MSGValori / a language's texts: zero-terminated strings; message n is the one after n zeros
  SelezioneAuto: u16 number of levels (2: make, model); a level: u16 entries, u32 address of the parent level (0 at the root),
    then 6-byte entries: u16 MSGValori id, u32 child level (data record at the last level)
  DatiAuto record: u16 charge (g), u16 pairs, pairs of u16 ids (description, value; bit 15: the id is in
    the language's texts, else in MSGValori), u16 diagnostic table
  Diagnostica: u16 0, u16 breakpoints, u32 0, breakpoints (ambient C x10, ascending), u32 per table,
    a table: six rows (HP min, HP max, LP min, LP max, vent min, vent max; bar or C x10), one value per
    breakpoint, never falling along a row
  Esiti: 27 u32, one per state triplet HP,LP,vent (0 above max, 1 below min, 2 in range) in base-3 order
    (000 first); each to u16 outcomes, then pairs of u16 ids (fault, remedy)
  MSGLingua: u16 languages (21), u32 per language to its texts (one English set for all)
dbecold_tec.txt, read by the ecolddbCE stand-in: one line per TecDoc key, "key;record", a record being
nine '@' levels ('-' where the database has none) and the charge, as uDbase parses FindTecDoc's answer.
"""
import os, struct

# make, [(model, TecDoc key, refrigerant, charge g, oil, diagnostic table)]
VEHICLES = [
    ("FIAT", [("Panda (169) 2003-2012", "1001", "R134a", 450, "PAG 46 - 100 ml", 0),
              ("Punto (188) 1999-2003", "1002", "R134a", 550, "PAG 46 - 120 ml", 0)]),
    ("FORD", [("Fiesta VI 2008-2017", "1003", "R134a", 420, "PAG 46 - 120 ml", 0),
              ("Focus II 2004-2011", "1004", "R134a", 600, "PAG 46 - 150 ml", 0)]),
    ("VOLKSWAGEN", [("Golf V 2003-2008", "1005", "R134a", 500, "PAG 46 - 110 ml", 0),
                    ("Golf VII 2012-2019", "1006", "R1234yf", 525, "PAG 46YF - 110 ml", 1)]),
]
BREAKPOINTS = [150, 200, 250, 300, 350, 400]
TABLES = [  # per table the six rows at the breakpoints
    [[80, 95, 110, 125, 140, 160], [110, 130, 150, 170, 190, 215],
     [10, 12, 14, 16, 18, 20], [20, 22, 25, 28, 31, 34],
     [30, 40, 50, 60, 70, 80], [70, 80, 100, 120, 140, 160]],
    [[75, 90, 105, 120, 135, 150], [105, 125, 145, 165, 185, 205],
     [10, 12, 14, 16, 18, 20], [20, 22, 25, 28, 31, 34],
     [30, 40, 50, 60, 70, 80], [70, 80, 100, 120, 140, 160]],
]
HP, LP, VENT = ({0: ("High pressure too high", "Clean the condenser, check its fan"),
                 1: ("High pressure too low", "Check the compressor and its clutch")},
                {0: ("Low pressure too high", "Check the expansion valve"),
                 1: ("Low pressure too low", "Check the dryer and the expansion valve")},
                {0: ("Vent temperature too high", "Check the air flaps and the blower"),
                 1: ("Vent temperature too low", "Check the evaporator sensor")})
BOTH = {(0, 0): ("Overcharge or air in the circuit", "Recover, vacuum, charge the vehicle's amount"),
        (1, 1): ("Refrigerant charge too low", "Leak test, then charge the vehicle's amount")}
IN_ORDER = ("A/C system in order", "No action needed")
LANGUAGES = 21  # modLingue.LNGG

values, texts = [], []
def vid(s):
    if s not in values: values.append(s)
    return values.index(s)
def tid(s):
    if s not in texts: texts.append(s)
    return 0x8000 | texts.index(s)
def strings(lst): return b"".join(s.encode("ascii") + b"\0" for s in lst)
u16 = lambda *v: struct.pack(">%dH" % len(v), *v)
u32 = lambda *v: struct.pack(">%dI" % len(v), *v)

def outcomes(h, l, v):
    if (h, l, v) == (2, 2, 2): return [IN_ORDER]
    out = [BOTH[h, l]] if (h, l) in BOTH else [m[s] for m, s in ((HP, h), (LP, l)) if s != 2]
    return out + ([VENT[v]] if v != 2 else [])

# Ids first (both string tables are written after the areas that use them are laid out).
records = [(vid(make), [(vid(m), k, r, g, o, t) for m, k, r, g, o, t in models]) for make, models in VEHICLES]
data = [[u16(g, 3, tid("Refrigerant"), vid(r), tid("Refrigerant charge"), vid("%d g" % g), tid("Oil"), vid(o), t)
         for _, _, r, g, o, t in models] for _, models in records]
triplets = [(h, l, v) for h in (0, 1, 2) for l in (0, 1, 2) for v in (0, 1, 2)]
blocks = {t: b"".join([u16(len(outcomes(*t)))] + [u16(tid(f), tid(r)) for f, r in outcomes(*t)]) for t in triplets}

# Layout: header, MSGValori, SelezioneAuto, DatiAuto, Diagnostica, Esiti, MSGLingua.
p_val = 44
p_sel = p_val + len(strings(values))
root_len = 6 + 6 * len(records)
level_at, at = [], p_sel + 2 + root_len
for _, models in records:
    level_at.append(at); at += 6 + 6 * len(models)
p_dat = at
data_at = []
for recs in data:
    data_at.append([])
    for r in recs: data_at[-1].append(at); at += len(r)
p_diag = at
tab_at = p_diag + 8 + 2 * len(BREAKPOINTS) + 4 * len(TABLES)
p_esiti = tab_at + sum(2 * len(BREAKPOINTS) * 6 for _ in TABLES)
block_at, at = {}, p_esiti + 4 * 27
for t in triplets:
    block_at[t] = at; at += len(blocks[t])
p_lng = at
p_texts = p_lng + 2 + 4 * LANGUAGES

sel = u16(2) + u16(len(records)) + u32(0) + b"".join(u16(m) + u32(level_at[i]) for i, (m, _) in enumerate(records))
for i, (_, models) in enumerate(records):
    sel += u16(len(models)) + u32(p_sel + 2) + b"".join(u16(m[0]) + u32(data_at[i][j]) for j, m in enumerate(models))
diag = u16(0, len(BREAKPOINTS)) + u32(0) + u16(*BREAKPOINTS)
diag += u32(*[tab_at + k * 12 * len(BREAKPOINTS) for k in range(len(TABLES))])
diag += b"".join(u16(*row) for table in TABLES for row in table)
body = (strings(values) + sel + b"".join(r for recs in data for r in recs) + diag
        + u32(*[block_at[t] for t in triplets]) + b"".join(blocks[t] for t in triplets)
        + u16(LANGUAGES) + u32(*[p_texts] * LANGUAGES) + strings(texts))
size = 44 + len(body)
head = u16(1, 10) + u32(size, 44, p_val, p_sel, p_dat, 0, p_diag, p_esiti, p_lng, 0)
assert p_texts == size - len(strings(texts))

here = os.path.join(os.path.dirname(os.path.abspath(__file__)), "data")
for name in ("dbecold.db", "dbecold_tec.db"):
    with open(os.path.join(here, name), "wb") as f:
        f.write(head + body)
with open(os.path.join(here, "dbecold_tec.txt"), "w", newline="\n") as f:
    for make, models in VEHICLES:
        for m, k, _, g, _, _ in models:
            f.write("%s;%s@%s@%s@%d\n" % (k, make, m, "@".join("-" * 7), g))
