writeline('Hello universe!');
function add(a as integer, b as integer) as integer {
return a + b;
}
writeline('1 + 2 = ' & add(1, 2));
