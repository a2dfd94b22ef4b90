01.00.02
Sample sensor setup
1.0
9600 8 N 1
CS 3139323030 38 4E 31     ' line settings in hex: 19200 baud, 8 data bits, no parity, one stop bit
CR 1000 41[ADDR]0D 4F4B0D  ' send "A" + address, expect "OK"
CO 500 5A0D                ' send "Z" and read no reply
CI 2000 49[ADDR]3F0D [ADDR]0D
DM 250
SR 100
