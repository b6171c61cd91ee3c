#!/usr/bin/env python3
"""Types-only skeleton of 006_DraviVo (bootstrap step 1 of the DraviVo <-> Functions cycle).

Reads DraviVo's .vb files and writes one .vb file that declares every namespace, type (with its
nesting and generic parameters), enum member and delegate name, and nothing else. It is compiled
as assembly DraviVo only so that Functions' reference assembly can be built; it never ships.
usage: gen_skeleton.py <DraviVo src folder> <output .vb>
"""
import os, re, sys

MODS = r'(?:(?:Public|Friend|Private|Protected|Partial|MustInherit|NotInheritable|Shadows|Shared|Overloads)\s+)*'
TYPE_RE = re.compile(r'^\s*' + MODS + r'(Class|Module|Structure|Interface|Enum)\s+(\[?\w+\]?)\s*(\(\s*Of\s+[^)]*\))?', re.I)
DELEG_RE = re.compile(r'^\s*' + MODS + r'Delegate\s+(Sub|Function)\s+(\w+)\s*(\(\s*Of\s+[^)]*\))?', re.I)
NS_RE = re.compile(r'^\s*Namespace\s+([\w.]+)', re.I)
END_RE = re.compile(r'^\s*End\s+(Class|Module|Structure|Interface|Enum|Namespace)\b', re.I)
MEMBER_RE = re.compile(r'^\s*(\[?\w+\]?)\s*(=\s*(-?\d+|&H[0-9A-F]+))?\s*(\'.*)?$', re.I)

class Node:
    def __init__(self, kind, name, generic=''):
        self.kind, self.name, self.generic = kind, name, generic
        self.children, self.members, self.delegates = {}, [], {}

def generic_params(text):
    if not text:
        return ''
    inner = text.strip()[1:-1].strip()[2:].strip()  # drop "(" "Of" ")"
    names = [p.strip().split()[0] for p in inner.split(',') if p.strip()]
    return '(Of ' + ', '.join(names) + ')'

def logical_lines(text):
    buf = ''
    for raw in text.splitlines():
        line = raw.rstrip()
        if line.endswith(' _'):
            buf += line[:-2] + ' '
            continue
        yield buf + line
        buf = ''

def parse(top, root, path):
    with open(path, encoding='utf-8-sig', errors='replace') as f:
        text = f.read()
    stack = [top]
    for line in logical_lines(text):
        s = line.strip()
        if not s or s.startswith("'") or s.startswith('#') or s.startswith('<'):
            if s.startswith('<') and '>' in s:
                s = s[s.index('>') + 1:].strip()
                line = s
            if not s or s.startswith("'") or s.startswith('#'):
                continue
        if END_RE.match(line):
            if len(stack) > 1:
                stack.pop()
            continue
        m = NS_RE.match(line)
        if m:
            node = stack[-1]
            name = m.group(1)
            if name.lower().startswith('global.'):
                node, name = root, name[7:]
            for part in name.split('.'):
                node = node.children.setdefault(('Namespace', part), Node('Namespace', part))
            stack.append(node)
            continue
        m = DELEG_RE.match(line)
        if m and stack[-1].kind != 'Enum':
            stack[-1].delegates[m.group(2)] = generic_params(m.group(3))
            continue
        m = TYPE_RE.match(line)
        if m and stack[-1].kind != 'Enum':
            kind = m.group(1).capitalize()
            gen = generic_params(m.group(3))
            key = (kind, m.group(2).lower(), gen.count(',') + (1 if gen else 0))
            node = stack[-1].children.get(key)
            if node is None:
                node = stack[-1].children[key] = Node(kind, m.group(2), gen)
            stack.append(node)
            continue
        if stack[-1].kind == 'Enum':
            m = MEMBER_RE.match(line)
            if m and m.group(1).lower() not in [x[0].lower() for x in stack[-1].members]:
                stack[-1].members.append((m.group(1), m.group(3)))

def emit(node, out, depth=0):
    pad = '    ' * depth
    for (kind, _, *_r), child in node.children.items():
        if kind == 'Namespace':
            if child.name == 'My':
                continue
            out.append(f'{pad}Namespace {child.name}')
            emit(child, out, depth + 1)
            out.append(f'{pad}End Namespace')
        elif kind == 'Enum':
            out.append(f'{pad}Public Enum {child.name}')
            for name, value in child.members:
                out.append(f'{pad}    {name}' + (f' = {value}' if value else ''))
            if not child.members:
                out.append(f'{pad}    None')
            out.append(f'{pad}End Enum')
        else:
            out.append(f'{pad}Public {kind} {child.name}{(" " + child.generic) if child.generic else ""}')
            if kind == 'Structure' and not child.children and not child.delegates:
                out.append(f'{pad}    Public Skeleton As Integer')
            emit(child, out, depth + 1)
            out.append(f'{pad}End {kind}')
    for name, gen in node.delegates.items():
        out.append(f'{pad}Public Delegate Sub {name}{(" " + gen) if gen else ""}()')

def main():
    src, dst = sys.argv[1], sys.argv[2]
    root = Node('Namespace', '')
    top = root.children[('Namespace', 'DraviVo')] = Node('Namespace', 'DraviVo')
    for dirpath, _, files in sorted(os.walk(src)):
        if os.sep + 'obj' in dirpath or os.sep + 'bin' in dirpath:
            continue
        for f in sorted(files):
            if f.lower().endswith('.vb'):
                parse(top, root, os.path.join(dirpath, f))
    out = ["' generated by build/gen_skeleton.py: types only, never shipped", 'Option Strict Off']
    emit(root, out)
    os.makedirs(os.path.dirname(dst), exist_ok=True)
    with open(dst, 'w', encoding='utf-8') as f:
        f.write('\n'.join(out) + '\n')

if __name__ == '__main__':
    main()
