; The BSR selects the 256-byte bank of a banked access.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        movlb   1
        movlw   0x5A
        movwf   0x10, BANKED    ; 0x110
        movlb   2
        movlw   0xA5
        movwf   0x10, BANKED    ; 0x210
        movlw   0x3C
        movwf   0x10, A         ; access bank: 0x010
        goto    $
        end
