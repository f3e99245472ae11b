#!/usr/bin/env bash
# lansa_subset.sh - recompute LansaTro's build subset: the one Compile/Page Remove list in
# 004_LansaTro/src/LansaTro.vbproj that names the files not yet in the build.
#
# Usage:  bash 004_LansaTro/lansa_subset.sh [-k] [-n] [REPO]
#   REPO  the checkout holding 004_LansaTro (default: the git top level of the current folder)
#   -k    keep: start from the list already in the .vbproj instead of an empty one (faster, but
#         the list can then only grow; run without -k after a merge so files that now compile
#         come back in)
#   -n    dry run: print the list it finds, leave the .vbproj as it was
#   SUBSET_LOG=FILE in the environment appends each pass's errors to FILE (to see what blocks)
#
# What it does: writes an empty (or, with -k, the current) list, runs
#   dotnet build 004_LansaTro/src/LansaTro.vbproj -v q -clp:NoSummary -nologo
# and takes every file an error names (VB: BC..., XAML: MC..., and errors in obj/**/X.g.vb, which
# belong to X.xaml). Each such file goes out with its group: the files in the same folder whose
# name up to the first dot is the same (X.xaml, X.2.xaml, X.xaml.vb, X.8.xaml.vb, X.vb, X.2.vb,
# X.v4.vb, X.xaml.designer.vb: one class split over files, or its variants). It adds them to the
# list and builds again, until the build succeeds. The list stays sorted, one file per line,
# between the BEGIN/END marker comments, so the markers and what lies between them are rewritten
# each run and nothing else in the .vbproj is touched. A merge conflict inside the list needs no
# resolving by hand: the whole block is rewritten. Needs bash, python3 and the dotnet SDK.
# Files removed in the .vbproj outside the markers (left out on purpose: a second copy of a class,
# another version's piece) are never touched, nor counted, nor put in the list.
# It stops with an error (exit 2) if an error names no file it may take out: a file outside
# src/, Application.xaml(.vb), My/MyWpfExtension.vb, or a build error without a file (restore, missing package).
# At the end it prints the names most often reported missing, and in/out counts.
# Each build takes from a few seconds (XAML pass 1 errors) to about a minute (full VB compile).
set -euo pipefail
KEEP=0; DRY=0
while getopts "kn" o; do case $o in k) KEEP=1;; n) DRY=1;; *) sed -n '2,12p' "$0"; exit 1;; esac; done
shift $((OPTIND-1))
REPO=${1:-$(git rev-parse --show-toplevel)}
PROJ="$REPO/004_LansaTro/src/LansaTro.vbproj"
[ -f "$PROJ" ] || { echo "no $PROJ" >&2; exit 1; }
exec python3 - "$PROJ" "$KEEP" "$DRY" <<'PY'
import os, re, subprocess, sys, time
proj, keep, dry = sys.argv[1], sys.argv[2] == "1", sys.argv[3] == "1"
src = os.path.dirname(proj)
BEGIN = "  <!-- BEGIN build subset: files not yet in the build. Written by lansa_subset.sh; edit by rerunning it. -->"
END = "  <!-- END build subset -->"
PROTECTED = re.compile(r"^(Application\.xaml(\.vb)?|My/MyWpfExtension\.vb)$")
text = open(proj, encoding="utf-8-sig").read()
orig = text
# first BEGIN to last END, so a merge conflict inside the list is swallowed and rewritten
m = re.search(r"^[ \t]*<!-- BEGIN build subset.*<!-- END build subset -->[ \t]*\n", text, re.S | re.M)
if m:
    head, tail, block = text[:m.start()], text[m.end():], m.group(0)
else:
    i = text.rindex("</Project>")
    head, tail, block = text[:i], text[i:], ""
if re.search(r"^(<<<<<<<|>>>>>>>)", head + tail, re.M):
    sys.exit("merge conflict markers outside the build-subset list: resolve them in %s first" % proj)
out = set(re.findall(r'<(?:Compile|Page) Remove="([^"]+)"', block)) if keep else set()
# files left out on purpose elsewhere in the .vbproj (outside the markers) are not the script's
fixed = set(f.replace("\\", "/") for f in re.findall(r'<(?:Compile|Page) Remove="([^"]+)"', head + tail))

# every .vb/.xaml of the project, by group key (folder, name up to the first dot)
files, groups = set(), {}
for d, dirs, fs in os.walk(src):
    dirs[:] = [x for x in dirs if x not in ("bin", "obj")]
    for f in fs:
        if f.endswith((".vb", ".xaml")):
            rel = os.path.relpath(os.path.join(d, f), src).replace(os.sep, "/")
            if rel in fixed: continue
            files.add(rel)
            groups.setdefault((os.path.dirname(rel), f.split(".")[0]), set()).add(rel)
out &= files   # -k: names of files that no longer exist drop out
def group(rel):
    return groups.get((os.path.dirname(rel), os.path.basename(rel).split(".")[0]), {rel})

def write(out):
    lines = [BEGIN, "  <ItemGroup>"]
    for f in sorted(out, key=str.lower):
        kind = "Page" if f.endswith(".xaml") else "Compile"
        lines.append('    <%s Remove="%s" />' % (kind, f))
    lines += ["  </ItemGroup>", END]
    body = head if head.endswith("\n") else head + "\n"
    with open(proj, "w", encoding="utf-8") as fh:
        fh.write(body + "\n".join(lines) + "\n" + tail)

err_re = re.compile(r"^(.*?)(?:\(\d+(?:,\d+)*\))?\s*:\s*error\s+(\w+)\s*:\s*(.*?)(?:\s+\[[^\]]*\])?$")
def owner(path):
    """Map the file an error names to the project file that goes out, or None."""
    p = os.path.normpath(path if os.path.isabs(path) else os.path.join(src, path))
    rel = os.path.relpath(p, src).replace(os.sep, "/")
    if rel.startswith("obj/"):                       # obj/<cfg>/<tfm>/<dir>/X.g.vb -> <dir>/X.xaml
        parts = rel.split("/")[3:]
        name = "/".join(parts)
        name = re.sub(r"\.g(\.i)?\.vb$", ".xaml", name)
        return name if name in files else None
    if rel in files:
        return rel
    # an #ExternalSource path of another tree (a hand copy of generated code): the one file of that name
    stem = path.replace("\\", "/").split("/")[-1].split(".")[0]
    same = sorted(f for f in files if f.split("/")[-1].split(".")[0] == stem)
    return same[0] if same and len({os.path.dirname(f) for f in same}) == 1 else None

it = 0
blockers = {}   # missing name -> files whose errors name it (all passes)
try:
    while True:
        it += 1
        write(out)
        t = time.time()
        r = subprocess.run(["dotnet", "build", proj, "-v", "q", "-clp:NoSummary", "-nologo"],
                           stdout=subprocess.PIPE, stderr=subprocess.STDOUT, text=True)
        errs = [l.strip() for l in r.stdout.splitlines() if ": error " in l]
        if os.environ.get("SUBSET_LOG"):
            with open(os.environ["SUBSET_LOG"], "a") as lf:
                lf.writelines("pass %d: %s\n" % (it, l) for l in errs)
        if r.returncode == 0:
            print("pass %d: build succeeded (%.0fs)" % (it, time.time() - t))
            break
        new, bad, codes = set(), [], {}
        for l in errs:
            m = err_re.match(l)
            f = owner(m.group(1)) if m and m.group(1) else None
            if f is None or PROTECTED.match(f):
                bad.append(l); continue
            codes[m.group(2)] = codes.get(m.group(2), 0) + 1
            mm = re.match(r"(?:Type )?'([\w.]+)' is not (?:defined|declared)", m.group(3))
            if mm: blockers.setdefault(mm.group(1), set()).add(f)
            new |= group(f)
        new -= out
        print("pass %d: %d errors, %d files out (+%d) (%.0fs) %s" % (it, len(errs), len(out | new), len(new),
              time.time() - t, " ".join("%s:%d" % kv for kv in sorted(codes.items(), key=lambda kv: -kv[1])[:6])))
        if bad or not new:
            print("errors that no removal can mend:", file=sys.stderr)
            for l in (bad or errs or r.stdout.splitlines()[-20:])[:40]:
                print("  " + l, file=sys.stderr)
            sys.exit(2)
        out |= new
finally:
    if dry:
        for f in sorted(out, key=str.lower): print(f)
        open(proj, "w", encoding="utf-8").write(orig)
n = len(files)
if blockers:
    print("names most often missing (files naming them, over all passes):")
    for k, v in sorted(blockers.items(), key=lambda kv: -len(kv[1]))[:20]:
        print("  %4d  %s" % (len(v), k))
print("in: %d files, out: %d files (of %d .vb/.xaml; %d more left out on purpose)" % (n - len(out), len(out), n, len(fixed)))
PY
