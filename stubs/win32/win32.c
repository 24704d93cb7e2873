/* Stand-in for the Windows calls of user32.dll (GetWindowLong, SetWindowLong) and kernel32.dll
 * (GlobalAddAtom, GlobalGetAtomName) that the Silent PC add-in and its sender make. Built as
 * libuser32.so: Mono finds user32.dll by that name, and kernel32.dll, which it maps to the process
 * itself, once the library is loaded with LD_PRELOAD. */
#include <stdint.h>

#define MAX_LONGS 256
#define MAX_ATOMS 256
#define MAX_NAME 256
#define FIRST_ATOM 0xC000

static struct { intptr_t hwnd; int index; int value; } longs[MAX_LONGS];
static int long_count;
static uint16_t atoms[MAX_ATOMS][MAX_NAME];
static int atom_count;

static int find_long(intptr_t hwnd, int index)
{
    for (int i = 0; i < long_count; i++)
        if (longs[i].hwnd == hwnd && longs[i].index == index)
            return i;
    return -1;
}

int GetWindowLong(intptr_t hwnd, int index)
{
    int i = find_long(hwnd, index);
    return i < 0 ? 0 : longs[i].value;
}

/* Returns the value it replaces, as Windows does. */
int SetWindowLong(intptr_t hwnd, int index, int value)
{
    int i = find_long(hwnd, index), old = 0;
    if (i < 0) {
        if (long_count == MAX_LONGS)
            return 0;
        i = long_count++;
        longs[i].hwnd = hwnd;
        longs[i].index = index;
    } else
        old = longs[i].value;
    longs[i].value = value;
    return old;
}

static int name_length(const uint16_t *name)
{
    int n = 0;
    while (name[n])
        n++;
    return n;
}

/* Adds a name of 16-bit characters, or finds it, and returns its atom; 0 when the table is full. */
uint16_t GlobalAddAtom(const uint16_t *name)
{
    int n = name_length(name), i, c;
    if (n >= MAX_NAME)
        return 0;
    for (i = 0; i < atom_count; i++) {
        for (c = 0; c <= n && atoms[i][c] == name[c]; c++)
            ;
        if (c > n)
            return FIRST_ATOM + i;
    }
    if (atom_count == MAX_ATOMS)
        return 0;
    for (c = 0; c <= n; c++)
        atoms[atom_count][c] = name[c];
    return FIRST_ATOM + atom_count++;
}

/* Copies the atom's name, cut to size - 1 characters and NUL-terminated, and returns its length;
 * 0 for an unknown atom. */
unsigned int GlobalGetAtomName(uint16_t atom, uint16_t *buffer, int size)
{
    int i = atom - FIRST_ATOM, n;
    if (atom < FIRST_ATOM || i >= atom_count || size <= 0)
        return 0;
    for (n = 0; n < size - 1 && atoms[i][n]; n++)
        buffer[n] = atoms[i][n];
    buffer[n] = 0;
    return n;
}
